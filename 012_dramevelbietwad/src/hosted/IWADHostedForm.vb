Namespace hosted

    ''' <summary>A dialog the designer hosts to maintain an item.</summary>
    Public Interface IWADHostedForm
        ''' <summary>What maintaining an item gave.</summary>
        Enum EnumMaintainItemRc
            EnumMaintainItemRcCancel = 0
            EnumMaintainItemRcNewLayout = 1
        End Enum
    End Interface

End Namespace
