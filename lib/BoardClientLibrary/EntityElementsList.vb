Namespace DataStructures
    ''' <summary>
    ''' The elements of one entity in one database, as the data server holds them.
    ''' </summary>
    Public Class EntityElementsList
        Private ReadOnly Elements As List(Of Element)

        Public Sub New(ByVal AEntity As Entity, ByVal DbName As String)
            Me.New(AEntity, DbName, Nothing, SearchOption.Starting)
        End Sub

        ''' <summary>
        ''' With a SearchText, only the elements whose code or description starts with it, ignoring
        ''' case; Nothing keeps all.
        ''' </summary>
        Public Sub New(ByVal AEntity As Entity, ByVal DbName As String, ByVal SearchText As String, ByVal Search As SearchOption)
            Elements = DataServer.GetElements(DbName, AEntity.Idx)
            If Not String.IsNullOrEmpty(SearchText) Then
                Elements = Elements.FindAll(Function(E) E.Code.StartsWith(SearchText, StringComparison.OrdinalIgnoreCase) OrElse E.Description.StartsWith(SearchText, StringComparison.OrdinalIgnoreCase))
            End If
        End Sub

        ''' <summary>
        ''' The element whose code, else whose description, equals Text ignoring case; Nothing where
        ''' none does.
        ''' </summary>
        Public Function GetElementByCodeOrDescription(ByVal Text As String) As Element
            Return If(Elements.Find(Function(E) String.Equals(E.Code, Text, StringComparison.OrdinalIgnoreCase)),
                      Elements.Find(Function(E) String.Equals(E.Description, Text, StringComparison.OrdinalIgnoreCase)))
        End Function

        ''' <summary>
        ''' The codes of those element idx, in that order; Nothing for an idx that is not in the list.
        ''' </summary>
        Public Function GetElementCodes(ByVal ElementIdxs As List(Of Integer)) As List(Of String)
            Return ElementIdxs.Select(Function(Idx) Elements.Find(Function(E) E.Idx = Idx)?.Code).ToList
        End Function
    End Class
End Namespace
