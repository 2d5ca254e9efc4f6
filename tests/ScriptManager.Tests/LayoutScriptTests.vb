''' <summary>
''' Checks that GetCoreLayout reads a script into a CoreLayout of blocks, sort, filters and
''' references, and that GetScript writes text which reads back to the same layout. Scripts are
''' single strings whose lines are joined by |, either written out or joined through TestData.Parse.
''' Entity, cube and rule names resolve against the TestData dictionary, so indexes such as Customer
''' 1, Product 2 and Month 3 come from there. The round-trip tests compare a second GetScript call
''' with the first, because the written text does not keep the wording or option order of the
''' source.
''' </summary>
Public Class LayoutScriptTests
    ''' <summary>
    ''' The Show "Product" after End Table is not read, which is why four blocks are expected from
    ''' five Show lines.
    ''' </summary>
    Private Const MainScript As String = "Database ""SALESDB""|Table ""Sales by customer""|ByRow ""Customer"" NoTotals|ByColumn ""Month"" NoTotals|" &
        "Show ""Sales"" DivideBy 1000; dec 2; Heading ""Net Sales""; Sort KeepTop 10; Filter(>10;<50)|Show ""Customer"" DisplayCode|" &
        "Show ""a+b""|Show ""Vertical %""|End Table|Show ""Product"""

    <Fact>
    Public Sub GetCoreLayout_ReadsEveryLineUpToEndTable()
        Dim Lay = GetCoreLayout(DD, MainScript)

        Assert.Equal("SALESDB", Lay.DatabaseName)
        Assert.Equal("Sales by customer", Lay.Title)
        ' Customer is entity 1 and Month is entity 3 in TestData.
        Assert.Equal({1}, Lay.ByRowIdx)
        Assert.Equal({3}, Lay.ByColIdx)
        Assert.False(Lay.DownTotal)
        Assert.Equal(4, Lay.Blocks.Count)

        Dim Cube = Assert.IsType(Of InfocubeBlock)(Lay.GetBlockByPos(0))
        ' "Sales" resolves through the cube's extended name, and the cube name comes back
        ' upper-cased as SALES_CUBE.
        Assert.Equal("SALES_CUBE", Cube.CubeName)
        Assert.Equal("SALESDB", Cube.DatabaseName)
        Assert.Equal(1000, Cube.Factor)
        Assert.Equal(2, Cube.DecDigits)
        Assert.Equal("Net Sales", Cube.Heading)
        Assert.Same(Cube, Lay.SortBlock)
        Assert.Equal(10, Lay.Sort.KeepTop)
        ' KeepTotals is True even though the script names only KeepTop.
        Assert.True(Lay.Sort.KeepTotals)
        Assert.Same(Cube, Lay.FilterABlock)
        Assert.Equal(10.0, Lay.FilterA.MinValue)
        Assert.Equal(50.0, Lay.FilterA.MaxValue)

        Dim EntityBlk = Assert.IsType(Of EntityBlock)(Lay.GetBlockByPos(1))
        Assert.Equal(1, EntityBlk.EntityIdx)
        Assert.Equal(EntitiesRelationshipsModeEnum.CodeOnly, EntityBlk.DispMode)
        Assert.Equal("a+b", Assert.IsType(Of AlgorithmBlock)(Lay.GetBlockByPos(2)).Algorithm)
        Assert.Equal(RankingFunctionsEnum.Vertical, Assert.IsType(Of RankingBlock)(Lay.GetBlockByPos(3)).RankingFunction)
    End Sub

    <Fact>
    Public Sub GetScript_WritesWhatGetCoreLayoutReadsBack()
        Dim Script = GetScript(Db, DD, GetCoreLayout(DD, MainScript), Nothing)
        Dim Lay = GetCoreLayout(DD, Script)

        Assert.Contains("Table ""Sales by customer""", Script)
        ' The written options come out in a fixed order (DivideBy, Heading, dec, NoTotals, Sort,
        ' Filter) rather than in the order they were read, and NoTotals is added.
        Assert.Contains(vbTab & "Show ""Sales"" DivideBy 1000; Heading ""Net Sales""; dec 2; NoTotals; Sort KeepTop 10; Filter(>10;<50)" & vbCrLf, Script)
        Assert.Equal("Sales by customer", Lay.Title)
        Assert.Equal(4, Lay.Blocks.Count)
        ' Writing the re-read layout must give the same text, so the written form does not change
        ' on a further read and write.
        Assert.Equal(Script, GetScript(Db, DD, Lay, Nothing))
    End Sub

    <Fact>
    Public Sub GetCoreLayout_ReadsReferToOfThreeEntitiesAndTotalByOfTwo()
        Dim Blk = Parse("Database ""SALESDB""", "Show ""Sales"" ReferTo[""Customer"":{1} ""Product"":{2} ""Month"":{2}] TotalBy[""Customer"" ""Product""]").GetBlockByPos(0)

        Assert.Same(DD.GetEntity(1), Blk.ReferA)
        Assert.Same(DD.GetEntity(2), Blk.ReferB)
        Assert.Same(DD.GetEntity(3), Blk.ReferC)
        ' The three entities fill slots A, B and C in script order, and each {n} token gives that
        ' slot's element index.
        Assert.Equal({1, 2, 2}, {Blk.ReferElemAIdx, Blk.ReferElemBIdx, Blk.ReferElemCIdx})
        Assert.Equal({1, 2}, Blk.TotalByIdxs)
        Assert.Equal({DD.GetEntity(1), DD.GetEntity(2)}, Blk.TotalBy)
    End Sub

    <Fact>
    Public Sub GetScript_RoundTripKeepsTitleByPageReferToAndFormulasAfterARanking()
        Dim Lay = Parse("Database ""SALESDB""", "Table ""Margins""", "Show ""Vertical %""", "Show ""a+b"" ReferTo[""Month"":{2}]", "Show ""c*2"" TotalBy[""Product""] Rule ""gross margin""", "End Table")
        Dim Filters As New ClientFilters
        ' A page selection on Month (entity 3) with no elements is written out and reads back as
        ' the layout's only entity, in group ByPage.
        Filters.Pages.Add(Db, New List(Of UserSelection) From {New UserSelection With {.EntityIdx = 3}})

        Dim Script = GetScript(Db, DD, Lay, Filters)
        Dim Back = GetCoreLayout(DD, Script)

        Assert.Equal("Margins", Back.Title)
        Assert.Equal(EntityGroup.ByPage, Back.Entities.Single.Group)
        Assert.Equal(3, Back.Entities.Single.EntityIdx)
        Assert.IsType(Of RankingBlock)(Back.GetBlockByPos(0))
        Assert.Equal("a+b", Assert.IsType(Of AlgorithmBlock)(Back.GetBlockByPos(1)).Algorithm)
        Assert.Equal(2, Back.GetBlockByPos(1).ReferElemAIdx)
        Assert.Equal("c*2", Assert.IsType(Of AlgorithmBlock)(Back.GetBlockByPos(2)).Algorithm)
        Assert.Equal(1, Back.GetBlockByPos(2).RuleIdx)
        Assert.Equal(Script, GetScript(Db, DD, Back, Filters))
    End Sub

    <Fact>
    Public Sub GetCoreLayout_SkipsUnknownNamesAndReadsFunctionsAndRules()
        Dim Lay = Parse("Database ""SALESDB""", "Show ""Nobody""", "Show ""Sales"" @""ycv"" @fy", "Show ""Sales"" @""trend"" @icp", "Show ""Sales"" Rule ""gross margin""")

        ' "Nobody" matches nothing in the dictionary and produces no block, so only three of the
        ' four Show lines remain.
        Assert.Equal(3, Lay.Blocks.Count)
        Dim Ycv = DirectCast(Lay.GetBlockByPos(0), InfocubeBlock)
        Assert.Equal(BlockFunction.YearCumulated, Ycv.Function)
        Assert.True(Ycv.FiscalYear)
        Dim Trend = DirectCast(Lay.GetBlockByPos(1), InfocubeBlock)
        Assert.Equal(BlockFunction.Trend, Trend.Function)
        Assert.True(Trend.IgnoreCurrentPeriod)
        Assert.Equal(1, Lay.GetBlockByPos(2).RuleIdx)
        ' The rule name matches regardless of case, and the heading takes the dictionary's
        ' spelling "Gross Margin".
        Assert.Equal("Gross Margin", Lay.GetBlockByPos(2).Heading)
    End Sub

    <Fact>
    Public Sub GetCoreLayout_ReadsFilterFormsWithOrAndAnd()
        Dim OrLay = Parse("Database ""SALESDB""", "Show ""Sales"" Filter(>10;or;<5)")
        Assert.Equal(AndOr.Or, OrLay.FiltersAndOr)
        ' Both conditions sit on the one Sales block, so FilterA and FilterB share it; >10 sets
        ' only a minimum and leaves MaxValue null.
        Assert.Same(OrLay.FilterABlock, OrLay.FilterBBlock)
        Assert.Equal(10.0, OrLay.FilterA.MinValue)
        Assert.Null(OrLay.FilterA.MaxValue)
        Assert.Equal(5.0, OrLay.FilterB.MaxValue)

        Dim AndLay = Parse("Database ""SALESDB""", "Show ""Sales"" Filter(>= 1;<= 9;and;>20)")
        Assert.Equal(AndOr.And, AndLay.FiltersAndOr)
        ' The >= 1 and <= 9 before "and" fill FilterA, and >20 after it fills FilterB; spaces
        ' after the operators are accepted.
        Assert.Equal({1.0, 9.0, 20.0}, {AndLay.FilterA.MinValue, AndLay.FilterA.MaxValue, AndLay.FilterB.MinValue})
    End Sub
End Class
