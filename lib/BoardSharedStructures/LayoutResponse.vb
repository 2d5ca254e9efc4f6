''' <summary>
''' A computed layout. Every array is 1-based: in Values row 1 holds the headings and column 1
''' the row labels.
''' </summary>
Public Class LayoutResponse
    Public Property Values As Object(,)
    Public Property SpreadColAttributes As SpreadColAttribute()
    Public Property SpreadRowAttributes As SpreadRowAttribute()
End Class

Public Class SpreadColAttribute
    ''' <summary>The 1-based position of this column's block; 0 on the label column.</summary>
    Public Property BlockPosition As Integer
End Class

Public Class SpreadRowAttribute
    Public Property LTVGtype As LTVGenum
End Class

Public Enum LTVGenum
    Line
    Text
    Void
    Group
    Total
End Enum

''' <summary>
''' How a computed layout is laid out on the grid and where it is written.
''' </summary>
Public Class FPSpreadParams
    Public Enum OutputTypeEnum
        AsPDF
        AsHTML
        AsXLS
        AsXML
    End Enum

    Public Property OutputType As OutputTypeEnum
    Public Property FileName As String
    Public Property Indenting As String
    Public Property ShowHeaders As Boolean
    Public Property ShowZeros As Boolean
    Public Property ShowHorizontalGrid As Boolean
    Public Property ShowVerticalGrid As Boolean
End Class
