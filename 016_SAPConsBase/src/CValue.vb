<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CValue
   Private m_ValueId As String
   Private m_Value As String
   Public Property Description As String

    ''' <summary>
    ''' Leaves ValueId Nothing, so Text returns an empty string until ValueId is set.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of <see cref=" CValue "/> class.
    ''' </summary>
    ''' <param name="aValueId">The <see cref="String"/> ValueId.</param>
    ''' <param name="aValueDesc">The <see cref="String"/> aValueDesc for the ValueId passed as first argument.</param>
    ''' <exception cref="ArgumentNullException">One of the arguments is null (Nothing in VB).</exception>
    Public Sub New(ByVal aValueId As String, ByVal aValueDesc As String)
      If aValueId Is Nothing Then
         Throw New ArgumentException("Parameter aValueId is nothing.", "aValueId")
      End If
      If aValueDesc Is Nothing Then
         Throw New ArgumentNullException("aValueDesc", "Parameter aValueDesc is nothing.")
      End If

      Me.ValueId = aValueId
      Me.Description = aValueDesc
   End Sub

   Public Property ValueId() As String
      Get
         Return Me.m_ValueId
      End Get
      Set(value As String)
         ' Assigning Nothing throws a NullReferenceException at StartsWith below.
         Me.m_ValueId = value
         Me.m_Value = Nothing
         ' An id of the form "@X@rest" keeps only what follows the second "@". For example,
         ' "@AB@1000" gives Value "1000".
         If value.StartsWith("@"c) Then
            ' The search starts at index 1 so the leading "@" is not matched again.
            Dim idxSecondAt As Integer = value.IndexOf("@", 1, StringComparison.InvariantCulture)
            If idxSecondAt <> -1 Then
               Me.m_Value = value.Substring(idxSecondAt + 1)
            End If
         End If
      End Set
   End Property

   Public ReadOnly Property Value As String
      Get
         ' Falls back to the full id when there is no second "@" or nothing follows it. For
         ' example, "@AB" and "@AB@" are returned unchanged.
         If [String].IsNullOrEmpty(Me.m_Value) Then
            Return Me.m_ValueId
         End If
         Return Me.m_Value
      End Get
   End Property

   Public ReadOnly Property Text() As String
      Get
         If [String].IsNullOrEmpty(Me.ValueId) Then
            Return [String].Empty
         End If
         ' With ValueId "@AB@1000" and Description "Cash", this gives "1000 | Cash".
         Return Me.Value & " | " & Me.Description
      End Get
   End Property

End Class
