' Stand-in for the data server, which cannot be had here: it holds each database's entity
' elements in memory. A caller adds them; EntityElementsList reads them.
Public Module DataServer
    Private ReadOnly ElementsByEntity As New Dictionary(Of Tuple(Of String, Integer), List(Of Element))

    Public Sub AddElement(ByVal DbName As String, ByVal EntityIdx As Integer, ByVal AElement As Element)
        Dim Key = Tuple.Create(DbName, EntityIdx)
        If Not ElementsByEntity.ContainsKey(Key) Then ElementsByEntity.Add(Key, New List(Of Element))
        ElementsByEntity(Key).Add(AElement)
    End Sub

    ''' <summary>
    ''' A copy of the elements of that entity in that database; an empty list where there are none.
    ''' </summary>
    Public Function GetElements(ByVal DbName As String, ByVal EntityIdx As Integer) As List(Of Element)
        Dim Found As List(Of Element) = Nothing
        ElementsByEntity.TryGetValue(Tuple.Create(DbName, EntityIdx), Found)
        Return New List(Of Element)(If(Found, New List(Of Element)))
    End Function
End Module
