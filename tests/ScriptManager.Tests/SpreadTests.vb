''' <summary>
''' Renders the SpreadData layout and response into a spreadsheet and checks the result cell by
''' cell, then through each export path. CoreLayoutToSpread is checked directly for text, alignment,
''' cell types and column widths. PrintFile writes XLS, HTML, XML and PDF files, which are read back
''' with NPOI, XDocument and PdfSharpCore. ExportWeb hands the workbook back as a stream. Sheet cell
''' (r, c) shows response value (r + 1, c + 1), because the response arrays start at 1.
''' </summary>
Public Class SpreadTests
    <Fact>
    Public Sub CoreLayoutToSpread_LaysTheResponseOutByBlock()
        Dim Sheet = CoreLayoutToSpread(Layout, Response, Params(FPSpreadParams.OutputTypeEnum.AsXLS)).ActiveSheet

        ' The response fills indexes 1 to 4 of its 5 by 5 array, giving four rows and four
        ' columns.
        Assert.Equal({4, 4}, {Sheet.RowCount, Sheet.ColumnCount})
        Assert.Equal(CellHorizontalAlignment.Center, Sheet.Cells(0, 0).HorizontalAlignment)
        Assert.Equal("Group A", Sheet.GetText(1, 0))
        ' Detail rows take the two-space Indenting from Params, but the group row does not.
        Assert.Equal("  Customer 1", Sheet.GetText(2, 0))
        Assert.Equal("Sales", Sheet.GetText(1, 1))
        Assert.True(DirectCast(Sheet.Cells(1, 1).CellType, TextCellType).Multiline)
        Assert.Equal(CellHorizontalAlignment.Center, Sheet.Cells(1, 1).HorizontalAlignment)
        Assert.Equal(2, DirectCast(Sheet.Cells(2, 1).CellType, NumberCellType).DecimalPlaces)
        ' Sheet column 1 belongs to block 1, Sales with dec 2, and column 3 belongs to block 2,
        ' a+b with dec 1.
        Assert.Equal(1234.5.ToString("F2"), Sheet.GetText(2, 1))
        Assert.Equal(4.0.ToString("F1"), Sheet.GetText(2, 3))
        Assert.Equal("n/a", Sheet.GetText(2, 2))
        ' Text in a number column is left-aligned, not centred.
        Assert.Equal(CellHorizontalAlignment.Left, Sheet.Cells(2, 2).HorizontalAlignment)
        Assert.Equal(New Date(2024, 1, 5).ToShortDateString, Sheet.GetText(3, 1))
        Assert.Equal(CellHorizontalAlignment.Center, Sheet.Cells(3, 1).HorizontalAlignment)
        ' A Nothing value gives empty text, and the 90-minute interval below it is shown as
        ' hh:mm:ss and centred.
        Assert.Equal("", Sheet.GetText(3, 2))
        Assert.Equal("01:30:00", Sheet.GetText(3, 3))
        Assert.Equal(CellHorizontalAlignment.Center, Sheet.Cells(3, 3).HorizontalAlignment)
        Assert.Equal(Sheet.Columns(1).Width, Sheet.Columns(2).Width)
        ' Columns 1 and 2 belong to the same block, so both get one width: the first column's
        ' preferred width plus 15.
        Assert.Equal(Sheet.Columns(1).GetPreferredWidth + 15, Sheet.Columns(2).Width)
    End Sub

    Private Function Written(ByVal OutputType As FPSpreadParams.OutputTypeEnum, ByVal Extension As String) As String
        ' Files go to the temp folder under one fixed name for each extension.
        Dim FileName = Path.Combine(Path.GetTempPath, "ScriptManagerTest" & Extension)
        Assert.True(PrintFile(Layout, Response, Params(OutputType, FileName)))
        Return FileName
    End Function

    <Fact>
    Public Sub PrintFile_WritesXlsWithNumbersAndTexts()
        Using Stream = File.OpenRead(Written(FPSpreadParams.OutputTypeEnum.AsXLS, ".xls"))
            Dim Rows = New HSSFWorkbook(Stream).GetSheetAt(0)
            Assert.Equal(1234.5, Rows.GetRow(2).GetCell(1).NumericCellValue)
            Assert.Equal("n/a", Rows.GetRow(2).GetCell(2).StringCellValue)
        End Using
    End Sub

    <Fact>
    Public Sub PrintFile_WritesHtmlTable()
        Dim Html = File.ReadAllText(Written(FPSpreadParams.OutputTypeEnum.AsHTML, ".html"))
        Assert.Contains("text-align:left;border-top:1px solid gray;border-bottom:1px solid gray;"">n/a</td>", Html)
        Assert.Contains(">Group A</td>", Html)
    End Sub

    <Fact>
    Public Sub PrintFile_WritesXmlCells()
        Dim Cells = XDocument.Load(Written(FPSpreadParams.OutputTypeEnum.AsXML, ".xml")).Descendants("Row").ElementAt(2).Elements("Cell")
        Assert.Equal({"  Customer 1", 1234.5.ToString("F2"), "n/a", 4.0.ToString("F1")}, Cells.Select(Function(C) C.Value))
    End Sub

    <Fact>
    Public Sub PrintFile_WritesPdfPage()
        Dim Pdf = PdfSharpCore.Pdf.IO.PdfReader.Open(Written(FPSpreadParams.OutputTypeEnum.AsPDF, ".pdf"), PdfSharpCore.Pdf.IO.PdfDocumentOpenMode.Import)
        Assert.Equal(1, Pdf.PageCount)
    End Sub

    <Fact>
    Public Sub PrintFile_ReturnsFalseWhenTheFileCannotBeWritten()
        ' A folder that does not exist makes the write fail, and PrintFile returns False.
        Assert.False(PrintFile(Layout, Response, Params(FPSpreadParams.OutputTypeEnum.AsXML, "/no such folder/out.xml")))
    End Sub

    <Fact>
    Public Sub ExportWeb_ReturnsTheWorkbookInAStream()
        Dim Stream = ExportWeb(Layout, Response, Params(FPSpreadParams.OutputTypeEnum.AsXLS))
        ' The stream is rewound so that HSSFWorkbook reads the workbook from its start.
        Stream.Position = 0
        Assert.Equal("n/a", New HSSFWorkbook(Stream).GetSheetAt(0).GetRow(2).GetCell(2).StringCellValue)
    End Sub
End Class
