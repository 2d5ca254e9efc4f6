''' <summary>
''' One block of a layout: a column group of values, with the options that a Show line sets.
''' Its kind is its class.
''' </summary>
Public MustInherit Class Block
    Public Property DatabaseName As String
    Public Property Position As Integer
    Public Property Factor As Single
    Public Property RowTotal As Boolean
    Public Property TotalMode As TotalModeEnum
    Public Property DecDigits As Integer
    Public Property AlertType As AlertTypeEnum
    Public Property Heading As String
    ''' <summary>
    ''' HideZeros is the only option that starts True. Every other property starts at its type's
    ''' default: 0, False, Nothing or the first enum member.
    ''' </summary>
    Public Property HideZeros As Boolean = True
    Public Property Hidden As Boolean
    ''' <summary>
    ''' RuleBlock declares nothing of its own and carries its rule through this index.
    ''' </summary>
    Public Property RuleIdx As Integer
    Public Property ReferA As Entity
    Public Property ReferB As Entity
    Public Property ReferC As Entity
    Public Property ReferElemAIdx As Integer
    Public Property ReferElemBIdx As Integer
    Public Property ReferElemCIdx As Integer
    ''' <summary>
    ''' These are read-only references to mutable lists. TotalBy and TotalByIdxs are filled
    ''' separately, and nothing here keeps them the same length or in step. DetailBy and DetailByIdx
    ''' are likewise independent.
    ''' </summary>
    Public ReadOnly Property TotalBy As New List(Of Entity)
    Public ReadOnly Property TotalByIdxs As New List(Of Integer)
    Public Property DetailBy As Entity
    Public Property DetailByIdx As Integer

    ''' <summary>
    ''' A refer counts as set by its entity alone. ReferElemAIdx is never checked, so an entity with
    ''' element idx 0 still gives True. B and C work the same way.
    ''' </summary>
    Public ReadOnly Property ReferAIsSet As Boolean
        Get
            Return ReferA IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property ReferBIsSet As Boolean
        Get
            Return ReferB IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property ReferCIsSet As Boolean
        Get
            Return ReferC IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' TypeOf also matches subclasses, so a class derived from InfocubeBlock would count as a data
    ''' block too. The other Is tests behave the same way for their classes.
    ''' </summary>
    Public ReadOnly Property IsDataBlock As Boolean
        Get
            Return TypeOf Me Is InfocubeBlock
        End Get
    End Property

    Public ReadOnly Property IsEntityBlock As Boolean
        Get
            Return TypeOf Me Is EntityBlock
        End Get
    End Property

    Public ReadOnly Property IsAlgorithmBlock As Boolean
        Get
            Return TypeOf Me Is AlgorithmBlock
        End Get
    End Property

    Public ReadOnly Property IsRuleBlock As Boolean
        Get
            Return TypeOf Me Is RuleBlock
        End Get
    End Property

    Public ReadOnly Property IsRankingBlock As Boolean
        Get
            Return TypeOf Me Is RankingBlock
        End Get
    End Property
End Class

Public Class InfocubeBlock
    Inherits Block
    Public Property CubeName As String
    ''' <summary>
    ''' Function is a keyword, so the name is bracketed. A new InfocubeBlock starts with
    ''' BlockFunction.Normal, its first member.
    ''' </summary>
    Public Property [Function] As BlockFunction
    ''' <summary>
    ''' This flag and BlockFunction.PreviousYear both exist, and nothing in these classes ties one
    ''' to the other.
    ''' </summary>
    Public Property PreviousYear As Boolean
    Public Property FiscalYear As Boolean
    Public Property IgnoreCurrentPeriod As Boolean
End Class

Public Class EntityBlock
    Inherits Block
    Public Property EntityIdx As Integer
    Public Property DispMode As EntitiesRelationshipsModeEnum
End Class

''' <summary>
''' A block that shows a rule of the data dictionary; RuleIdx is Block's.
''' </summary>
Public Class RuleBlock
    Inherits Block
End Class

Public Class RankingBlock
    Inherits Block
    Public Property RankingFunction As RankingFunctionsEnum
End Class

Public Class AlgorithmBlock
    Inherits Block
    Public Property Algorithm As String
    Public Property AlgoType As AlgoTypeEnum
End Class

Public Enum BlockFunction
    Normal
    ProgressivePeriod
    PreviousYear
    YearCumulated
    YearMobileTotal
    YearMobileAverage
    LastValue
    Trend
    Forecast
End Enum

Public Enum TotalModeEnum
    Normal
    NoTotals
    Recalc
End Enum

Public Enum AlertTypeEnum
    ''' <summary>
    ''' These members have explicit values, so their numbers stay fixed if members are reordered.
    ''' The unnumbered enums take 0, 1, 2 in declaration order.
    ''' </summary>
    None = 0
    PositiveNegative = 1
    PositiveNegativeByBlocks = 2
End Enum

Public Enum AlgoTypeEnum
    AsNumber
    AsText
    AsDate
    AsPicture
End Enum

Public Enum EntitiesRelationshipsModeEnum
    Multidimensional
    CodeOnly
    DescriptionOnly
    CodeAndDescription
End Enum

Public Enum RankingFunctionsEnum
    Vertical
    CumulatedVertical
    Counter
    CumulatedCounter
    CumulatedValue
    Ranking80_95
End Enum
