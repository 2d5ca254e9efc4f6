' GetCoreLayout keeps its dictionaries in Static variables and GetScript reads IsMyComputer, so
' the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The data dictionary and the data server's elements that every test reads, built once.
''' Entities Customer (1), Product (2), Month (3, not cached), described Customers..., each with
''' elements 1 and 2 coded C01, C02, P01...; cube Sales (named Sales_Cube); rule 1 "Gross Margin".
''' </summary>
Public Module TestData
    Public Const Db As String = "SALESDB"
    Public ReadOnly DD As DataDictionary = BuildDictionary()

    Private Function BuildDictionary() As DataDictionary
        Dim Result As New DataDictionary
        For Each Name In {"Customer", "Product", "Month"}
            Dim AEntity As New Entity With {.Idx = Result.Entities.Count + 1, .Extended = Name, .Description = Name & "s", .Caching = Name <> "Month"}
            Result.Entities.Add(AEntity.Idx, AEntity)
            For Ei = 1 To 2
                DataServer.AddElement(Db, AEntity.Idx, New Element With {.Idx = Ei, .Code = Left(Name, 1) & "0" & Ei, .Description = Name & " " & Ei})
            Next
        Next
        Result.Cubes.Add(New Cube With {.Name = "Sales_Cube", .Extended = "Sales"})
        Result.RulesList.Add(1, "Gross Margin")
        Return Result
    End Function

    ''' <summary>
    ''' Script lines joined by |, as GetCoreLayout and GetClientFilter take them.
    ''' </summary>
    Public Function Parse(ByVal ParamArray Lines As String()) As CoreLayout
        Return GetCoreLayout(DD, Join(Lines, "|"))
    End Function
End Module

''' <summary>
''' A computed layout of two blocks (Sales over columns 2 and 3, a+b in column 4) by Customer,
''' with Month and Product by column, and the response that fills it: a heading row, a group row
''' and two lines holding a number, a text, a date, a Nothing and an interval.
''' </summary>
Public Module SpreadData
    Public Function Layout() As CoreLayout
        Return Parse("Database ""SALESDB""", "ByRow ""Customer""", "ByColumn ""Month"" ""Product""", "Show ""Sales"" dec 2", "Show ""a+b"" dec 1")
    End Function

    Public Function Response() As LayoutResponse
        Dim Values As Object(,) = New Object(4, 4) {}
        Dim Rows As Object()() = {
            New Object() {"Customer", "Month 1", "Month 2", "a+b"},
            New Object() {"Group A", "Sales", "Sales", "Sum"},
            New Object() {"Customer 1", 1234.5, "n/a", 4},
            New Object() {"Customer 2", New Date(2024, 1, 5), Nothing, New BoardUtilities.BoardIntervalTime(TimeSpan.FromMinutes(90))}}
        For Ri = 1 To 4
            For Ci = 1 To 4
                Values(Ri, Ci) = Rows(Ri - 1)(Ci - 1)
            Next
        Next
        Return New LayoutResponse With {
            .Values = Values,
            .SpreadColAttributes = {Nothing, New SpreadColAttribute, New SpreadColAttribute With {.BlockPosition = 1}, New SpreadColAttribute With {.BlockPosition = 1}, New SpreadColAttribute With {.BlockPosition = 2}},
            .SpreadRowAttributes = {Nothing, New SpreadRowAttribute, New SpreadRowAttribute With {.LTVGtype = LTVGenum.Group}, New SpreadRowAttribute, New SpreadRowAttribute}}
    End Function

    Public Function Params(ByVal OutputType As FPSpreadParams.OutputTypeEnum, Optional ByVal FileName As String = Nothing) As FPSpreadParams
        Return New FPSpreadParams With {.OutputType = OutputType, .FileName = FileName, .Indenting = "  ", .ShowHorizontalGrid = True}
    End Function
End Module
