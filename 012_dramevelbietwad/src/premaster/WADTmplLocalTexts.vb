Namespace premaster.wadmaster.wadtmplbwbean

  ''' <summary>The local (language dependent) texts of a web template: one row per text key and language.</summary>
  Public Class WADTmplLocalTexts
    Inherits DataSet

    Public Sub New()
      MyBase.New("WADTmplLocalTexts")
      Tables.Add(New LOCALTEXTDataTable())
    End Sub

    Public Class LOCALTEXTDataTable
      Inherits DataTable

      Public Sub New()
        MyBase.New("LOCALTEXT")
        Columns.Add("TEXTKEY", GetType(String))
        Columns.Add("LANGU", GetType(String))
        Columns.Add("TEXT", GetType(String))
        PrimaryKey = New DataColumn() {Columns("TEXTKEY"), Columns("LANGU")}
      End Sub
    End Class
  End Class

End Namespace
