' GetCoreLayout keeps its dictionaries in Static variables and GetScript reads IsMyComputer, so
' the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The data dictionary and the data server's elements that every test reads, built once.
''' Entities Customer (1), Product (2), Month (3, not cached), each with elements 1 and 2 coded
''' C01, C02, P01...; cube Sales (named SALES_CUBE); rule 1 "Gross Margin".
''' </summary>
Public Module TestData
    Public Const Db As String = "SALESDB"
    Public ReadOnly DD As DataDictionary = BuildDictionary()

    Private Function BuildDictionary() As DataDictionary
        Dim Result As New DataDictionary
        For Each Name In {"Customer", "Product", "Month"}
            Dim AEntity As New Entity With {.Idx = Result.Entities.Count + 1, .Extended = Name, .Description = Name, .Caching = Name <> "Month"}
            Result.Entities.Add(AEntity.Idx, AEntity)
            For Ei = 1 To 2
                DataServer.AddElement(Db, AEntity.Idx, New Element With {.Idx = Ei, .Code = Left(Name, 1) & "0" & Ei, .Description = Name & " " & Ei})
            Next
        Next
        Result.Cubes.Add(New Cube With {.Name = "SALES_CUBE", .Extended = "Sales"})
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
