Imports System.Runtime.InteropServices
Namespace Logging.Core

    ''' <summary>
    ''' Levels are ordered by integer value, with higher meaning more severe. Equals, GetHashCode
    ''' and Compare use only the value, so two levels with the same value but different names count
    ''' as equal.
    ''' </summary>
    <ComVisible(False)>
    Public NotInheritable Class CLevel
        Implements IComparable(Of CLevel)

        ''' <summary>
        ''' Off (100000) sits above Fatal and All (0) below every named level, so they bound the
        ''' range.
        ''' </summary>
        Public Shared ReadOnly Off As New CLevel(100000, "OFF")

        Public Shared ReadOnly Fatal As New CLevel(70000, "FATAL", "Fatal Error")

        Public Shared ReadOnly [Error] As New CLevel(60000, "ERROR", "Error")

        Public Shared ReadOnly Warn As New CLevel(50000, "WARN", "Warning")

        Public Shared ReadOnly Info As New CLevel(40000, "INFO", "Information")

        Public Shared ReadOnly Debug As New CLevel(30000, "DEBUG", "Debugging")

        Public Shared ReadOnly Performance As New CLevel(20000, "PERFORMANCE", "Performnace")

        Public Shared ReadOnly All As New CLevel(0, "ALL", "=All Levels=")

#Region "Static Factory"

        Public Sub New(ByVal aLevel As Integer, ByVal aLevelName As String, ByVal aDisplayName As String)
            ' In Visual Basic a string compared = Nothing is also true when it is empty, so an
            ' empty name throws as well.
            If aLevelName = Nothing Then
                Throw New ArgumentNullException("aLevel")
            End If
            If aDisplayName = Nothing Then
                Throw New ArgumentNullException("aDisplayName")
            End If

            m_LevelValue = aLevel
            ' Interned, so equal level names share one string instance.
            m_LevelName = String.Intern(aLevelName)
            m_LevelDisplayName = aDisplayName
        End Sub

        Public Sub New(ByVal aLevel As Integer, ByVal aLevelName As String)
            Me.New(aLevel, aLevelName, aLevelName)
        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property Name() As String
            Get
                Return m_LevelName
            End Get
        End Property

        Public ReadOnly Property Value() As Integer
            Get
                Return m_LevelValue
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                Return m_LevelDisplayName
            End Get
        End Property

#End Region

        Public Overrides Function ToString() As String
            Return m_LevelName
        End Function

        Public Overrides Function Equals(ByVal o As Object) As Boolean
            Dim r As CLevel = TryCast(o, CLevel)
            If r Is Nothing Then
                ' Object.Equals on a non-CLevel argument, including Nothing, returns False.
                Return MyBase.Equals(o)
            Else
                Return Me.m_LevelValue = r.m_LevelValue
            End If
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' The hash is the level value, consistent with Equals.
            Return Me.m_LevelValue
        End Function

#Region "IComparable Members"

        Public Function CompareTo(ByVal aOtherLevel As CLevel) As Integer Implements IComparable(Of CLevel).CompareTo
            ' Nothing throws here, whereas the shared Compare sorts Nothing first.
            If aOtherLevel Is Nothing Then
                Throw New ArgumentException(String.Concat("Parameter: aOtherLevel, Value: [", aOtherLevel, "] is not an instance of Level"))
            End If

            Return CLevel.Compare(Me, aOtherLevel)
        End Function

#Region "Operators"

        ''' <summary>
        ''' Returns <c>true</c> if <paramref name="l"/> is of higher
        ''' level than <paramref name="r"/>.
        ''' </summary>
        Public Shared Operator >(ByVal l As CLevel, ByVal r As CLevel) As Boolean
            ' The relational operators dereference both operands, so a Nothing operand throws
            ' NullReferenceException. Only = and <> go through Compare and accept Nothing.
            Return l.m_LevelValue > r.m_LevelValue
        End Operator

        ''' <summary>
        ''' Returns <c>true</c> if <paramref name="l"/> is of lower
        ''' level than <paramref name="r"/>.
        ''' </summary>
        Public Shared Operator <(ByVal l As CLevel, ByVal r As CLevel) As Boolean
            Return l.m_LevelValue < r.m_LevelValue
        End Operator

        ''' <summary>
        ''' Returns <c>true</c> if <paramref name="l"/> is of a higher
        ''' or equal level than <paramref name="r"/>.
        ''' </summary>
        Public Shared Operator >=(ByVal l As CLevel, ByVal r As CLevel) As Boolean
            Return l.m_LevelValue >= r.m_LevelValue
        End Operator

        ''' <summary>
        ''' Returns <c>true</c> if <paramref name="l"/> is of a lower
        ''' or equal level than <paramref name="r"/>.
        ''' </summary>
        Public Shared Operator <=(ByVal l As CLevel, ByVal r As CLevel) As Boolean
            Return l.m_LevelValue <= r.m_LevelValue
        End Operator

        ''' <summary>
        ''' Returns <c>true</c> if <paramref name="l"/> and <paramref name="r"/> 
        ''' represent the same level.
        ''' </summary>
        Public Shared Operator =(ByVal l As CLevel, ByVal r As CLevel) As Boolean
            ' Nothing = Nothing is True, and Nothing compared with any level is False.
            Return CLevel.Compare(l, r) = 0
        End Operator

        ''' <summary>
        ''' Returns <c>true</c> if <paramref name="l"/> and <paramref name="r"/>
        ''' represent a different level.
        ''' </summary>
        Public Shared Operator <>(ByVal l As CLevel, ByVal r As CLevel) As Boolean
            Return Not (l = r)
        End Operator

#End Region

#End Region

#Region "IComparable Helpers"

        ''' <summary>
        ''' Compares two levels.
        ''' </summary>
        ''' <param name="l">the left hand level</param>
        ''' <param name="r">the right hand level</param>
        ''' <returns>An integer indicating the relative values of <paramref name="l"/> and <paramref name="r"/>.</returns>
        ''' <remarks>
        ''' <para>
        ''' An integer indicating the relative values of <paramref name="l"/> and <paramref name="r"/>:
        ''' </para>
        ''' <list type="table">
        '''     <item>
        '''         <term>0</term>
        '''         <description><paramref name="l"/> and <paramref name="r"/> are the same object or are both null</description>
        '''     </item>
        '''     <item>
        '''         <term>&lt; 0</term>
        '''         <description><paramref name="l"/> is less than <paramref name="r"/>.</description>
        '''     </item>
        '''     <item>
        '''         <term>0</term>
        '''         <description><paramref name="l"/> and <paramref name="r"/> represent the same level.</description>
        '''     </item>
        '''     <item>
        '''         <term>&gt; 0</term>
        '''         <description><paramref name="l"/> is greater than <paramref name="r"/>.</description>
        '''     </item>
        ''' </list>
        ''' </remarks>
        Public Shared Function Compare(ByVal l As CLevel, ByVal r As CLevel) As Integer
            ' The same instance, including both Nothing, gives 0. Otherwise the result is the
            ' value difference, e.g. Compare(Warn, Info) = 50000 - 40000 = 10000, so only its sign
            ' is meaningful.
            If Object.ReferenceEquals(l, r) Then
                Return 0
            End If

            ' If l is null, then it is less than right (right cannot be less than l)
            If l Is Nothing And r Is Nothing Then
                Return 0
            End If
            If l Is Nothing Then
                Return -1
            End If

            ' If r is null, then it is less than left
            If r Is Nothing Then
                Return 1
            End If

            ' Both levels are not null compare the level values
            Return l.m_LevelValue - r.m_LevelValue
        End Function

#End Region

#Region "Fields"

        Private ReadOnly m_LevelValue As Integer
        Private ReadOnly m_LevelName As String
        Private ReadOnly m_LevelDisplayName As String

#End Region

    End Class

End Namespace
