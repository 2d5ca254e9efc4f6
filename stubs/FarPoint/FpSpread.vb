' Stand-in for the FarPoint Spread grid control, of which no package is served: a sheet keeps
' each cell's text and shows it through its cell type; the outputs are in SpreadOutput.vb.
Namespace FarPoint.Win.Spread
    Public Class FpSpread
        Inherits Control

        Public ReadOnly Property Sheets As SheetViewCollection

        Public Sub New()
            Sheets = New SheetViewCollection(Me)
        End Sub

        Public ReadOnly Property ActiveSheet As SheetView
            Get
                ' This always returns the first sheet, whereas FarPoint Spread returns the sheet
                ' at ActiveSheetIndex.
                Return Sheets(0)
            End Get
        End Property
    End Class

    Public Class SheetViewCollection
        Inherits List(Of SheetView)
        Private ReadOnly Owner As FpSpread

        Friend Sub New(ByVal Owner As FpSpread)
            Me.Owner = Owner
        End Sub

        Public Shadows Sub Add(ByVal Sheet As SheetView)
            Sheet.Owner = Owner
            MyBase.Add(Sheet)
        End Sub
    End Class

    Public Class SheetView
        Friend Owner As FpSpread
        Private ReadOnly CellItems As New Dictionary(Of Tuple(Of Integer, Integer), Cell)
        Private ReadOnly RowItems As New Dictionary(Of Integer, Row)
        Private ReadOnly ColumnItems As New Dictionary(Of Integer, Column)

        Public Property AutoCalculation As Boolean = True
        Public Property RowCount As Integer
        Public Property ColumnCount As Integer
        Public Property RowHeaderVisible As Boolean = True
        Public Property ColumnHeaderVisible As Boolean = True
        Public Property DisplayZero As Boolean = True
        Public Property HorizontalGridLine As New GridLine(GridLineType.Flat)
        Public Property VerticalGridLine As New GridLine(GridLineType.Flat)
        Public Property PrintInfo As New PrintInfo

        Public ReadOnly Property Cells(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Cell
            Get
                Return Item(CellItems, Tuple.Create(RowIndex, ColumnIndex), Function() New Cell)
            End Get
        End Property

        Public ReadOnly Property Rows(ByVal Index As Integer) As Row
            Get
                Return Item(RowItems, Index, Function() New Row(Me, Index))
            End Get
        End Property

        Public ReadOnly Property Columns(ByVal Index As Integer) As Column
            Get
                Return Item(ColumnItems, Index, Function() New Column(Me, Index))
            End Get
        End Property

        Private Shared Function Item(Of TKey, TValue)(ByVal Items As Dictionary(Of TKey, TValue), ByVal Key As TKey, ByVal Create As Func(Of TValue)) As TValue
            If Not Items.ContainsKey(Key) Then Items.Add(Key, Create())
            Return Items(Key)
        End Function

        Public Sub SetText(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer, ByVal Text As String)
            ' Unlike FarPoint Spread, where text set on a number cell is parsed into the cell's
            ' value, this only stores the string, and every read parses it again.
            Cells(RowIndex, ColumnIndex).Text = Text
        End Sub

        ''' <summary>
        ''' The text that the cell shows: as its cell type formats it, else as it was set.
        ''' </summary>
        Friend Function GetText(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As String
            Dim ACell As Cell = Cells(RowIndex, ColumnIndex)
            If ACell.CellType Is Nothing Then Return If(ACell.Text, String.Empty)
            Return ACell.CellType.Format(ACell.Text, DisplayZero)
        End Function

        ''' <summary>
        ''' The alignment that the cell shows: General puts numbers right and text left.
        ''' </summary>
        Friend Function GetAlignment(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As CellHorizontalAlignment
            Dim ACell As Cell = Cells(RowIndex, ColumnIndex)
            If ACell.HorizontalAlignment <> CellHorizontalAlignment.General Then Return ACell.HorizontalAlignment
            Return If(TypeOf ACell.CellType Is CellType.NumberCellType, CellHorizontalAlignment.Right, CellHorizontalAlignment.Left)
        End Function

        ''' <summary>
        ''' The size of the shown text in the control's font; a multiline text cell by its lines.
        ''' </summary>
        Friend Function MeasureCell(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Size
            Dim TextType = TryCast(Cells(RowIndex, ColumnIndex).CellType, CellType.TextCellType)
            Dim Flags As TextFormatFlags = If(TextType IsNot Nothing AndAlso TextType.Multiline, TextFormatFlags.NoPadding, TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
            Return TextRenderer.MeasureText(GetText(RowIndex, ColumnIndex), Owner.Font, New Size(Integer.MaxValue, Integer.MaxValue), Flags)
        End Function
    End Class

    Public Class Cell
        Friend Text As String
        Public Property CellType As CellType.BaseCellType
        Public Property HorizontalAlignment As CellHorizontalAlignment
    End Class

    Public Class Row
        Private ReadOnly Sheet As SheetView
        Private ReadOnly Index As Integer
        Public Property VerticalAlignment As CellVerticalAlignment
        Public Property Height As Single

        Friend Sub New(ByVal Sheet As SheetView, ByVal Index As Integer)
            Me.Sheet = Sheet
            Me.Index = Index
            Height = Sheet.Owner.Font.Height
        End Sub

        ''' <summary>
        ''' The height of the row's tallest shown text, at least one line of the control's font.
        ''' </summary>
        Public Function GetPreferredHeight() As Single
            Dim Preferred As Integer = Sheet.Owner.Font.Height
            For ColumnIndex = 0 To Sheet.ColumnCount - 1
                Preferred = Math.Max(Preferred, Sheet.MeasureCell(Index, ColumnIndex).Height)
            Next
            Return Preferred
        End Function
    End Class

    Public Class Column
        Private ReadOnly Sheet As SheetView
        Private ReadOnly Index As Integer
        Public Property Width As Single = 60

        Friend Sub New(ByVal Sheet As SheetView, ByVal Index As Integer)
            Me.Sheet = Sheet
            Me.Index = Index
        End Sub

        ''' <summary>
        ''' The width of the column's widest shown text.
        ''' </summary>
        Public Function GetPreferredWidth() As Single
            Dim Preferred As Integer = 0
            For RowIndex = 0 To Sheet.RowCount - 1
                Preferred = Math.Max(Preferred, Sheet.MeasureCell(RowIndex, Index).Width)
            Next
            Return Preferred
        End Function
    End Class

    Public Class PrintInfo
        Public Property PrintToPdf As Boolean
        Public Property PdfFileName As String
    End Class

    Public Class GridLine
        Public ReadOnly Property Type As GridLineType

        Public Sub New(ByVal Type As GridLineType)
            Me.Type = Type
        End Sub
    End Class

    Public Enum GridLineType
        None
        Flat
    End Enum

    Public Enum CellHorizontalAlignment
        General
        Left
        Center
        Right
    End Enum

    Public Enum CellVerticalAlignment
        General
        Top
        Center
        Bottom
    End Enum
End Namespace

Namespace FarPoint.Win.Spread.CellType
    Public MustInherit Class BaseCellType
        Friend Overridable Function Format(ByVal Text As String, ByVal DisplayZero As Boolean) As String
            Return If(Text, String.Empty)
        End Function
    End Class

    ''' <summary>
    ''' Shows a number with DecimalPlaces decimals, and a zero blank where the sheet hides zeros.
    ''' </summary>
    Public Class NumberCellType
        Inherits BaseCellType
        Public Property DecimalPlaces As Integer
        ''' <summary>
        ''' MinimumValue and MaximumValue are stored but never checked here, whereas FarPoint
        ''' Spread's NumberCellType keeps a cell's value within that range.
        ''' </summary>
        Public Property MinimumValue As Double
        Public Property MaximumValue As Double

        Friend Overrides Function Format(ByVal Text As String, ByVal DisplayZero As Boolean) As String
            Dim Value As Double
            If Not Double.TryParse(Text, Value) Then Return MyBase.Format(Text, DisplayZero)
            If Value = 0 And Not DisplayZero Then Return String.Empty
            Return Value.ToString("F" & DecimalPlaces)
        End Function
    End Class

    Public Class TextCellType
        Inherits BaseCellType
        Public Property Multiline As Boolean
    End Class
End Namespace

Namespace FarPoint.Win.Spread.Model
    Public Enum IncludeHeaders
        None
    End Enum
End Namespace

Namespace FarPoint.Excel
    Public Enum ExcelSaveFlags
        NoFlagsSet = 0
    End Enum
End Namespace
