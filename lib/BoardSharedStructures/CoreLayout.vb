''' <summary>
''' A layout: its blocks, its entities by row, column and page, and its sort and filters.
''' </summary>
Public Class CoreLayout
    Public Property DatabaseName As String
    Public Property Title As String
    Public ReadOnly Property Blocks As New Dictionary(Of Integer, Block)
    Public ReadOnly Property Entities As New List(Of LayoutEntity)
    ''' <summary>
    ''' DownTotal, RowShowAll and ColShowAll start True, unlike the Block options.
    ''' </summary>
    Public Property DownTotal As Boolean = True
    Public Property RowShowAll As Boolean = True
    Public Property ColShowAll As Boolean = True
    Public Property SortBlock As Block
    Public ReadOnly Property Sort As New LayoutSort
    Public ReadOnly Property FilterA As New LayoutFilter
    Public ReadOnly Property FilterB As New LayoutFilter
    Public Property FilterABlock As Block
    Public Property FilterBBlock As Block
    Public Property FiltersAndOr As AndOr

    Public Sub AddBlock(ByVal Blk As Block)
        ' The key is the count before adding, so blocks get keys 0, 1, 2 in the order added, and
        ' Position is not set here. After a removal the count can equal a live key: with keys 0,
        ' 1, 2 and 0 removed, Count is 2 and Add(2) throws.
        Blocks.Add(Blocks.Count, Blk)
    End Sub

    ''' <summary>
    ''' The block with that zero-based Position, or Nothing where there is none.
    ''' </summary>
    Public Function GetBlockByPos(ByVal Pos As Integer) As Block
        ' The lookup matches Position, not the dictionary key. Where several blocks share a
        ' Position, the first one the dictionary enumerates wins.
        Return Blocks.Values.FirstOrDefault(Function(Blk) Blk.Position = Pos)
    End Function

    Public Sub AddEntityByRow(ByVal EntityIdx As Integer)
        ' Entities keep their order of addition across all groups, with no duplicate check, so one
        ' entity can be added by row and by column both.
        Entities.Add(New LayoutEntity With {.EntityIdx = EntityIdx, .Group = EntityGroup.ByRow})
    End Sub

    Public Sub AddEntityByCol(ByVal EntityIdx As Integer)
        Entities.Add(New LayoutEntity With {.EntityIdx = EntityIdx, .Group = EntityGroup.ByColumn})
    End Sub

    Public Sub AddEntityByPage(ByVal EntityIdx As Integer)
        Entities.Add(New LayoutEntity With {.EntityIdx = EntityIdx, .Group = EntityGroup.ByPage})
    End Sub

    Public ReadOnly Property ByRowIdx As List(Of Integer)
        Get
            ' A new list is built on each read, so changing the returned list does not change the
            ' layout.
            Return Entities.Where(Function(AL) AL.Group = EntityGroup.ByRow).Select(Function(AL) AL.EntityIdx).ToList
        End Get
    End Property

    Public ReadOnly Property ByColIdx As List(Of Integer)
        Get
            Return Entities.Where(Function(AL) AL.Group = EntityGroup.ByColumn).Select(Function(AL) AL.EntityIdx).ToList
        End Get
    End Property

    Public ReadOnly Property IsFilterAEnabled As Boolean
        Get
            ' A filter is enabled only by having a block. The MinValue and MaxValue of FilterA
            ' play no part here.
            Return FilterABlock IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property IsFilterBEnabled As Boolean
        Get
            Return FilterBBlock IsNot Nothing
        End Get
    End Property
End Class

Public Class LayoutEntity
    Public Property EntityIdx As Integer
    Public Property Group As EntityGroup
End Class

Public Class LayoutSort
    Public Property SortDirection As AscDesc
    Public Property KeepTop As Integer
    Public Property KeepTotals As Boolean
End Class

Public Class LayoutFilter
    ''' <summary>
    ''' Nothing means the filter has no bound on that side.
    ''' </summary>
    Public Property MinValue As Nullable(Of Double)
    Public Property MaxValue As Nullable(Of Double)
End Class

Public Enum EntityGroup
    ByRow
    ByColumn
    ByPage
End Enum

Public Enum AscDesc
    ''' <summary>
    ''' Descending is 0, so a new LayoutSort sorts descending until it is set otherwise.
    ''' </summary>
    Descending
    Ascending
End Enum

Public Enum AndOr
    ''' <summary>
    ''' And is 0, so a new layout combines its two filters with And.
    ''' </summary>
    [And] = 0
    [Or] = 1
End Enum
