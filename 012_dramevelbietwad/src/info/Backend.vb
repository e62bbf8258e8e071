Imports dramevel.bi.et.communication
Imports dramevel.bi.et.common.appl

Namespace info
  ''' <summary>
  ''' Minimum support package checks against the connected server. Every isMinimum property reads
  ''' SPLevel again, so each call reads ServerVersion again.
  ''' </summary>
  Public Class Backend

    ''' <summary>
    ''' The level is the number before the slash in ServerVersion, for example "70012/1234" gives
    ''' 70012.
    ''' </summary>
    Private Shared ReadOnly Property SPLevel() As Integer
      Get
        ' Without a connection the level counts as 70015. Then isMinimumSP8 through isMinimumSP15
        ' return True and isMinimumSP16 returns False.
        If Not CommunicationFactory.Connected Then
          Return 70015
        End If

        Dim lServerInfo As String = CommunicationFactory.SAPConnection.ServerVersion
        Dim parts() As String = lServerInfo.Split("/"c)

        ' These checks describe the expected shape: ten characters in all, split by a single slash
        ' into five and four.
        Log.Trace.Assert((lServerInfo.Length = 10), "No information provided")
        Log.Trace.Assert((parts.Length = 2), "No information provided")
        Log.Trace.Assert((parts(0).Length = 5), "No information provided")
        Log.Trace.Assert((parts(1).Length = 4), "No information provided")

        Try
          ' Only the part before the slash is used; the part after it never affects the result.
          Return Integer.Parse(parts(0))
        Catch ex As Exception
          Log.Trace.Exception(ex, Nothing)
        End Try

        ' Reached only when parsing fails. -1 is below every threshold, so all isMinimum
        ' properties then return False.
        Return -1
      End Get
    End Property

    ''' <summary>
    ''' This method returns a flag indication if the support package level is at least SP 8 or not.
    ''' </summary>
    ''' <value>flag indicating support package level</value>
    ''' <returns>flag showing if support package level is greater or equal to SP 8</returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isMinimumSP8() As Boolean
      Get
        ' Equal counts as reaching the level: 70008 returns True, 70007 returns False. The other
        ' isMinimum properties follow the same rule with their own threshold.
        Dim CheckedSPLevel As Integer = 70008
        Dim ActualSPLevel As Integer = SPLevel
        If ActualSPLevel < CheckedSPLevel Then
          Return False
        End If
        Return True
      End Get
    End Property

    ''' <summary>
    ''' This method returns a flag indication if the support package level is at least SP 9 or not.
    ''' </summary>
    ''' <value>flag indicating support package level</value>
    ''' <returns>flag showing if support package level is greater or equal to SP 9</returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isMinimumSP9() As Boolean
      Get
        Dim CheckedSPLevel As Integer = 70009
        Dim ActualSPLevel As Integer = SPLevel
        If ActualSPLevel < CheckedSPLevel Then
          Return False
        End If
        Return True
      End Get
    End Property

    ''' <summary>
    ''' This method returns a flag indication if the support package level is at least SP 10 or not.
    ''' </summary>
    ''' <value>flag indicating support package level</value>
    ''' <returns>flag showing if support package level is greater or equal to SP 10</returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isMinimumSP10() As Boolean
      Get
        Dim CheckedSPLevel As Integer = 70010
        Dim ActualSPLevel As Integer = SPLevel
        If ActualSPLevel < CheckedSPLevel Then
          Return False
        End If
        Return True
      End Get
    End Property

    ''' <summary>
    ''' This method returns a flag indication if the support package level is at least SP 11 or not.
    ''' </summary>
    ''' <value>flag indicating support package level</value>
    ''' <returns>flag showing if support package level is greater or equal to SP 11</returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isMinimumSP11() As Boolean
      Get
        Dim CheckedSPLevel As Integer = 70011
        Dim ActualSPLevel As Integer = SPLevel
        If ActualSPLevel < CheckedSPLevel Then
          Return False
        End If
        Return True
      End Get
    End Property

    ''' <summary>
    ''' This method returns a flag indication if the support package level is at least SP 12 or not.
    ''' </summary>
    ''' <value>flag indicating support package level</value>
    ''' <returns>flag showing if support package level is greater or equal to SP 12</returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isMinimumSP12() As Boolean
      Get
        Dim CheckedSPLevel As Integer = 70012
        Dim ActualSPLevel As Integer = SPLevel
        If ActualSPLevel < CheckedSPLevel Then
          Return False
        End If
        Return True
      End Get
    End Property


    ''' <summary>
    ''' This method returns a flag indication if the support package level is at least SP 13 or not.
    ''' </summary>
    ''' <value>flag indicating support package level</value>
    ''' <returns>flag showing if support package level is greater or equal to SP 13</returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isMinimumSP13() As Boolean
      Get
        Dim CheckedSPLevel As Integer = 70013
        Dim ActualSPLevel As Integer = SPLevel
        If ActualSPLevel < CheckedSPLevel Then
          Return False
        End If
        Return True
      End Get
    End Property

    ''' <summary>
    ''' This method returns a flag indication if the support package level is at least SP 14 or not.
    ''' </summary>
    ''' <value>flag indicating support package level</value>
    ''' <returns>flag showing if support package level is greater or equal to SP 14</returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isMinimumSP14() As Boolean
      Get
        Dim CheckedSPLevel As Integer = 70014
        Dim ActualSPLevel As Integer = SPLevel
        If ActualSPLevel < CheckedSPLevel Then
          Return False
        End If
        Return True
      End Get
    End Property

    ''' <summary>
    ''' This method returns a flag indication if the support package level is at least SP 15 or not.
    ''' </summary>
    ''' <value>flag indicating support package level</value>
    ''' <returns>flag showing if support package level is greater or equal to SP 15</returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isMinimumSP15() As Boolean
      Get
        ' With no connection the fallback level of 70015 equals this threshold, so this returns
        ' True.
        Dim CheckedSPLevel As Integer = 70015
        Dim ActualSPLevel As Integer = SPLevel
        If ActualSPLevel < CheckedSPLevel Then
          Return False
        End If
        Return True
      End Get
    End Property


    ''' <summary>
    ''' This method returns a flag indication if the support package level is at least SP 16 or not.
    ''' </summary>
    ''' <value>flag indicating support package level</value>
    ''' <returns>flag showing if support package level is greater or equal to SP 16</returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property isMinimumSP16() As Boolean
      Get
        ' This is the lowest threshold above the fallback of 70015, so it returns False when no
        ' server is connected.
        Dim CheckedSPLevel As Integer = 70016
        Dim ActualSPLevel As Integer = SPLevel
        If ActualSPLevel < CheckedSPLevel Then
          Return False
        End If
        Return True
      End Get
    End Property

  End Class ' class
End Namespace
