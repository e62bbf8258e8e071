Imports SAPConsBase
Imports Xunit

Public Class DtoTests

    <Fact>
    Public Sub ValueIdKeepsTheValueAfterTheSecondAt()
        ' The Text of "@AB@1000" shows only the part after the second "@" plus " | " and the
        ' description. An id that is just "@AB@", or has no "@", keeps its whole value.
        Assert.Equal("1000 | Cash", New CValue("@AB@1000", "Cash").Text)
        Assert.Equal("@AB@", New CValue("@AB@", "x").Value)
        Assert.Equal("1000", New CValue("1000", "x").Value)
    End Sub

    <Fact>
    Public Sub DataInstancesCountNothingAndEmptyUnitAsEqual()
        ' Equals is expected to compare column, row, value and unit, treating a Nothing unit like
        ' "".
        Dim a As New CDataInstance With {.Column = 1, .Row = 2, .Value = 3, .Unit = Nothing}
        Assert.True(a.Equals(New CDataInstance With {.Column = 1, .Row = 2, .Value = 3, .Unit = ""}))
        Assert.False(a.Equals(New CDataInstance With {.Column = 1, .Row = 2, .Value = 3, .Unit = "EUR"}))
        Assert.False(a.Equals(New CDataInstance With {.Column = 1, .Row = 2, .Value = 4}))
    End Sub

End Class
