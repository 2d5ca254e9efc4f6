''' <summary>
''' What a database holds: its entities by Idx, its cubes and its rules (rule idx to rule text).
''' </summary>
Public Class DataDictionary
    Public ReadOnly Property Entities As New Dictionary(Of Integer, Entity)
    Public ReadOnly Property Cubes As New List(Of Cube)
    Public ReadOnly Property RulesList As New Dictionary(Of Integer, String)

    Public Function GetEntity(ByVal Idx As Integer) As Entity
        Return Entities(Idx)
    End Function
End Class

Public Class Entity
    Public Property Idx As Integer
    Public Property Extended As String
    Public Property Description As String
    Public Property Caching As Boolean
End Class

Public Class Cube
    Public Property Name As String
    Public Property Extended As String
End Class

Public Class Element
    Public Property Idx As Integer
    Public Property Code As String
    Public Property Description As String
End Class

''' <summary>
''' The elements chosen for one entity.
''' </summary>
Public Class UserSelection
    Public Property EntityIdx As Integer
    Public ReadOnly Property ElementsList As New List(Of UserSelectionElement)
End Class

Public Class UserSelectionElement
    Public Property ElementIdx As Integer

    Public Sub New(ByVal ElementIdx As Integer)
        Me.ElementIdx = ElementIdx
    End Sub
End Class

''' <summary>
''' A client's selections and page entities, each by database name.
''' </summary>
Public Class ClientFilters
    Public ReadOnly Property Selections As New Dictionary(Of String, List(Of UserSelection))
    Public ReadOnly Property Pages As New Dictionary(Of String, List(Of UserSelection))
End Class
