''' <summary>
''' Checks that GetClientFilter turns the Select block of a script into one UserSelection per
''' entity, finding elements by code or by description, and that GetScript writes those selections
''' back. AssertSelections holds the result both tests expect: entities 1 and 2, with elements 1 and
''' 2 for the first and element 2 for the second. The second test flips the shared IsMyComputer flag
''' between two GetScript calls and resets it in Finally so that later tests see False.
''' </summary>
Public Class ClientFilterTests
    Private Function Selections(ByVal Script As String) As List(Of UserSelection)
        Return GetClientFilter(Db, DD, Script)
    End Function

    Private Sub AssertSelections(ByVal Found As List(Of UserSelection))
        Assert.Equal({1, 2}, Found.Select(Function(US) US.EntityIdx))
        Assert.Equal({1, 2}, Found(0).ElementsList.Select(Function(E) E.ElementIdx))
        Assert.Equal({2}, Found(1).ElementsList.Select(Function(E) E.ElementIdx))
    End Sub

    <Fact>
    Public Sub GetClientFilter_FindsElementsByCodeOrDescriptionAndDropsUnknownOnes()
        AssertSelections(Selections("Database ""SALESDB""|Select|""Customer"" ""C01"" ""customer 2"" ""Nobody""|""Product"" ""P02""|End Select|Table"))
    End Sub

    <Fact>
    Public Sub GetScript_WritesElementsAsCodesOrAsIdxTokens()
        Dim Lay = Parse("Database ""SALESDB""", "Show ""Sales"" ReferTo[""Customer"":{2}]")
        Dim Filters As New ClientFilters
        Filters.Selections.Add(Db, Selections("Select|""Customer"" ""C01"" ""C02""|""Product"" ""P02""|End Select"))
        Try
            IsMyComputer = False
            Dim AsCodes = GetScript(Db, DD, Lay, Filters)
            IsMyComputer = True
            Dim AsTokens = GetScript(Db, DD, Lay, Filters)

            Assert.Contains(vbTab & """Customer"" ""C01"" ""C02""" & vbCrLf, AsCodes)
            Assert.Contains(" ReferTo[""Customer"": ""C02""]", AsCodes)
            Assert.Contains(vbTab & """Customer"" {1} {2}" & vbCrLf, AsTokens)
            Assert.Contains(" ReferTo[""Customer"":{2}]", AsTokens)
            AssertSelections(Selections(AsCodes))
        Finally
            IsMyComputer = False
        End Try
    End Sub
End Class
