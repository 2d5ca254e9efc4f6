' Stand-in for FarPoint Spread's outputs: PDF through PdfSharpCore, .xls through NPOI, HTML and
' XML written here. Each writes the texts that the sheet shows.
Namespace FarPoint.Win.Spread
    Partial Public Class FpSpread
        ''' <summary>
        ''' Where the sheet's PrintInfo asks for PDF, draws the sheet as a grid into PdfFileName;
        ''' there is no printer to send it to otherwise.
        ''' </summary>
        Public Sub PrintSheet(ByVal Sheet As SheetView)
            If Not Sheet.PrintInfo.PrintToPdf Then Return
            If Not TypeOf GlobalFontSettings.FontResolver Is PdfFontResolver Then GlobalFontSettings.FontResolver = New PdfFontResolver
            Const Margin As Double = 36
            Const PointsPerPixel As Double = 0.75
            Dim PdfFont As New XFont(Font.Name, Font.SizeInPoints)
            Dim Pen As New XPen(XColors.Gray, 0.5)
            Dim TableWidth As Double = 0
            For ColumnIndex = 0 To Sheet.ColumnCount - 1
                TableWidth += Sheet.Columns(ColumnIndex).Width * PointsPerPixel
            Next

            Dim Document As New PdfDocument
            Dim Page As PdfPage = Nothing
            Dim Graphics As XGraphics = Nothing
            Dim Y As Double
            For RowIndex = 0 To Sheet.RowCount - 1
                Dim Height As Double = Sheet.Rows(RowIndex).Height * PointsPerPixel
                If Page Is Nothing OrElse Y + Height > Page.Height.Point - Margin Then
                    Graphics?.Dispose()
                    Page = Document.AddPage()
                    Page.Width = XUnit.FromPoint(Math.Max(Page.Width.Point, TableWidth + 2 * Margin))
                    Graphics = XGraphics.FromPdfPage(Page)
                    Y = Margin
                End If
                Dim X As Double = Margin
                For ColumnIndex = 0 To Sheet.ColumnCount - 1
                    Dim Width As Double = Sheet.Columns(ColumnIndex).Width * PointsPerPixel
                    Dim Format As New XStringFormat
                    Select Case Sheet.GetAlignment(RowIndex, ColumnIndex)
                        Case CellHorizontalAlignment.Center : Format.Alignment = XStringAlignment.Center
                        Case CellHorizontalAlignment.Right : Format.Alignment = XStringAlignment.Far
                    End Select
                    Select Case Sheet.Rows(RowIndex).VerticalAlignment
                        Case CellVerticalAlignment.Top : Format.LineAlignment = XLineAlignment.Near
                        Case CellVerticalAlignment.Bottom : Format.LineAlignment = XLineAlignment.Far
                        Case Else : Format.LineAlignment = XLineAlignment.Center
                    End Select
                    Dim Lines As String() = Sheet.GetText(RowIndex, ColumnIndex).Split(ChrW(10))
                    For Li = 0 To Lines.Length - 1
                        Graphics.DrawString(Lines(Li).TrimEnd(ChrW(13)), PdfFont, XBrushes.Black, New XRect(X + 2, Y + Li * Height / Lines.Length, Width - 4, Height / Lines.Length), Format)
                    Next
                    If Sheet.HorizontalGridLine.Type <> GridLineType.None Then
                        Graphics.DrawLine(Pen, X, Y, X + Width, Y)
                        Graphics.DrawLine(Pen, X, Y + Height, X + Width, Y + Height)
                    End If
                    If Sheet.VerticalGridLine.Type <> GridLineType.None Then
                        Graphics.DrawLine(Pen, X, Y, X, Y + Height)
                        Graphics.DrawLine(Pen, X + Width, Y, X + Width, Y + Height)
                    End If
                    X += Width
                Next
                Y += Height
            Next
            If Page Is Nothing Then Page = Document.AddPage()
            Graphics?.Dispose()
            Document.Save(Sheet.PrintInfo.PdfFileName)
        End Sub

        Public Sub SaveExcel(ByVal FileName As String, ByVal Headers As Model.IncludeHeaders)
            ' The Headers argument is ignored, so no row or column headers are written whatever is
            ' asked, unlike FarPoint Spread, which includes the headers it names.
            Using Target As FileStream = File.Create(FileName)
                WriteWorkbook(Target)
            End Using
        End Sub

        ''' <summary>
        ''' The Flags argument is ignored here, while FarPoint Spread uses it to choose what the
        ''' saved workbook holds.
        ''' </summary>
        Public Sub SaveExcel(ByVal Target As Stream, ByVal Flags As Global.FarPoint.Excel.ExcelSaveFlags)
            WriteWorkbook(Target)
        End Sub

        ''' <summary>
        ''' Writes the active sheet as an .xls workbook: number cells as numbers with their decimals,
        ''' the rest as text, with the column widths. The stream stays open.
        ''' </summary>
        Private Sub WriteWorkbook(ByVal Target As Stream)
            Dim Sheet As SheetView = ActiveSheet
            Dim Book As New HSSFWorkbook
            Dim BookSheet As ISheet = Book.CreateSheet("Sheet1")
            Dim Styles As New Dictionary(Of Integer, ICellStyle)
            For RowIndex = 0 To Sheet.RowCount - 1
                Dim BookRow As IRow = BookSheet.CreateRow(RowIndex)
                For ColumnIndex = 0 To Sheet.ColumnCount - 1
                    Dim BookCell As ICell = BookRow.CreateCell(ColumnIndex)
                    Dim Text As String = Sheet.GetText(RowIndex, ColumnIndex)
                    Dim Number = TryCast(Sheet.Cells(RowIndex, ColumnIndex).CellType, CellType.NumberCellType)
                    Dim Value As Double
                    If Number IsNot Nothing AndAlso Text <> String.Empty AndAlso Double.TryParse(Sheet.Cells(RowIndex, ColumnIndex).Text, Value) Then
                        If Not Styles.ContainsKey(Number.DecimalPlaces) Then
                            Styles.Add(Number.DecimalPlaces, Book.CreateCellStyle)
                            Styles(Number.DecimalPlaces).DataFormat = Book.CreateDataFormat.GetFormat(If(Number.DecimalPlaces > 0, "0." & New String("0"c, Number.DecimalPlaces), "0"))
                        End If
                        BookCell.SetCellValue(Value)
                        BookCell.CellStyle = Styles(Number.DecimalPlaces)
                    Else
                        BookCell.SetCellValue(Text)
                    End If
                Next
            Next
            For ColumnIndex = 0 To Sheet.ColumnCount - 1
                ' Excel widths are in 1/256 of a character, about 7 pixels.
                BookSheet.SetColumnWidth(ColumnIndex, CInt(Sheet.Columns(ColumnIndex).Width * 256 / 7))
            Next
            Book.Write(Target, True)
        End Sub
    End Class

    Partial Public Class SheetView
        ''' <summary>
        ''' A table of the shown texts, with each cell's alignment and the grid lines the sheet shows.
        ''' </summary>
        Public Sub SaveHtml(ByVal FileName As String)
            Dim Borders As String = String.Empty
            If HorizontalGridLine.Type <> GridLineType.None Then Borders += "border-top:1px solid gray;border-bottom:1px solid gray;"
            If VerticalGridLine.Type <> GridLineType.None Then Borders += "border-left:1px solid gray;border-right:1px solid gray;"
            Dim Html As New Text.StringBuilder("<html><body><table style=""border-collapse:collapse"">" & vbCrLf)
            For RowIndex = 0 To RowCount - 1
                Html.Append("<tr>")
                For ColumnIndex = 0 To ColumnCount - 1
                    Html.Append("<td style=""width:" & CInt(Columns(ColumnIndex).Width) & "px;text-align:" & GetAlignment(RowIndex, ColumnIndex).ToString.ToLower & ";" & Borders & """>")
                    Html.Append(Net.WebUtility.HtmlEncode(GetText(RowIndex, ColumnIndex)) & "</td>")
                Next
                Html.Append("</tr>" & vbCrLf)
            Next
            Html.Append("</table></body></html>" & vbCrLf)
            File.WriteAllText(FileName, Html.ToString)
        End Sub

        ''' <summary>
        ''' The sheet's rows and cells with their shown texts.
        ''' </summary>
        Public Sub SaveXml(ByVal FileName As String)
            Using Writer As XmlWriter = XmlWriter.Create(FileName, New XmlWriterSettings With {.Indent = True})
                Writer.WriteStartElement("Sheet")
                For RowIndex = 0 To RowCount - 1
                    Writer.WriteStartElement("Row")
                    For ColumnIndex = 0 To ColumnCount - 1
                        Writer.WriteElementString("Cell", GetText(RowIndex, ColumnIndex))
                    Next
                    Writer.WriteEndElement()
                Next
                Writer.WriteEndElement()
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Maps a font family that is not installed, such as the control's default font, to DejaVu Sans.
    ''' </summary>
    Friend Class PdfFontResolver
        Inherits PdfSharpCore.Utils.FontResolver

        Public Sub New()
            NullIfFontNotFound = True
        End Sub

        Public Overrides Function ResolveTypeface(ByVal FamilyName As String, ByVal IsBold As Boolean, ByVal IsItalic As Boolean) As FontResolverInfo
            Return If(MyBase.ResolveTypeface(FamilyName, IsBold, IsItalic), MyBase.ResolveTypeface("DejaVu Sans", IsBold, IsItalic))
        End Function
    End Class
End Namespace
