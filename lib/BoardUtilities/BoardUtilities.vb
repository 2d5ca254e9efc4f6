Public Enum SearchOption
    Starting
End Enum

''' <summary>
''' A time-interval value of a layout cell.
''' </summary>
Public Class BoardIntervalTime
    Public Property Interval As TimeSpan

    Public Sub New(ByVal Interval As TimeSpan)
        Me.Interval = Interval
    End Sub

    Public Overrides Function ToString() As String
        Return Interval.ToString
    End Function
End Class
