' Converts between a line-based layout script and CoreLayout objects, and turns a layout with its
' LayoutResponse values into a FarPoint spreadsheet for export. GetCoreLayout and GetClientFilter
' split a script into trimmed lines and track Select sections. They split each line on
' double-quote marks through ArrayClean, and GetCoreLayoutBlock reads each block's options through
' ParseValue, ParseText and ParseDelimiters. GetScript goes the other way, writing a CoreLayout
' and its client filters in the same keyword syntax those parsers read. GetCoreLayout keeps its
' cube and entity maps in Static locals that persist across calls and are refilled only by a
' Database line. CoreLayoutToSpread builds the sheet that PrintFile writes to a PDF, HTML, XLS or
' XML file and that ExportWeb saves into a memory stream.
Imports System.IO
Imports FarPoint.Win.Spread
Imports FarPoint.Win.Spread.Model
Imports BoardSharedStructures
Imports BoardUtilities
Imports BoardClientLibrary
Imports System.Windows.Forms
Imports FarPoint.Win.Spread.CellType
Imports System.Drawing.Printing
Imports System.Threading.Thread
Imports FarPoint.Win

Public Module ScriptManager
    ''' <summary>
    ''' GetScript reads this flag: when it is False, elements of entities with Caching set are
    ''' written as quoted codes looked up through EntityElementsList, otherwise as {index} tokens.
    ''' </summary>
    Public IsMyComputer As Boolean                                       'True if the Layout runs on same machine of the DataServer

#Region "Parameters costants"
    Const eq As String = "="                                             'Constant Equal
    Const sep As String = ";"                                            'Constant semicolon
    ''' <summary>
    ''' ap1 and ap2 both hold one double-quote character; GetScript wraps names, codes and algorithm
    ''' text in ap2, and the parsers split lines on the same character (Chr(34)).
    ''' </summary>
    Const ap1 As String = """"                                           'Constant apice
    Const ap2 As String = """"                                           'Constant apice
    ''' <summary>
    ''' GetScript starts section lines with this tab; both parsers delete every tab before
    ''' splitting, so the indent never reaches keyword matching.
    ''' </summary>
    Const ind As String = vbTab                                          'Constant indent
    Const eol As String = vbCrLf                                         'Constant eol
#End Region

#Region "Filters Manager - Get Functions"
    ''' <summary>
    ''' Reads the entity selections of a script: each line other than Select and End Select whose
    ''' first token is an entity's extended code becomes a UserSelection, and the remaining tokens
    ''' are resolved to elements of that entity in database DbName. Unlike GetCoreLayout, IsInSelect
    ''' starts True here, so such lines count even before the first Select; only lines after an End
    ''' Select and before the next Select are ignored. Unknown entities and tokens that resolve to
    ''' no element are dropped without error.
    ''' </summary>
    Public Function GetClientFilter(ByVal DbName As String, ByVal DD As DataDictionary, ByVal Query As String) As List(Of UserSelection)
        Dim ClientFilter As New List(Of UserSelection)
        ' Maps the upper-cased extended code of each entity to its Idx, so lookups with the
        ' upper-cased tokens from ArrayClean match regardless of case; Dictionary.Add throws
        ' ArgumentException if two entities' extended codes are equal ignoring case.
        Dim EntityDic As Dictionary(Of String, Integer)
        'Ext code, Entity Idx
        Dim Pi As Integer
        Dim Line As String
        Dim StringElem As String
        Dim AEntity As Entity

        Dim ln As String
        Dim Lns As String()
        Dim Lns2 As String()
        Dim AllLinesList As New List(Of String)
        'Pulisce la query da eventuali Tab, Converte |

        Line = Query
        ' Tabs are deleted and pipe characters become line breaks, so a one-line script such as
        ' Select|"CUSTOMER" "A1"|End Select is read as three lines.
        Line = Replace(Line, vbTab, "")
        If InStr(Line, "|") > 0 Then Line = Replace(Line, "|", vbCrLf)
        ' ReplaceIgnoringCase replaces every case-insensitive occurrence, so "End Select" becomes
        ' the single word END_SELECT that the loop below compares against. Text inside quoted
        ' names is rewritten too.
        Line = ReplaceIgnoringCase(Line, "END SELECT", "END_SELECT")
        ' A final line break is appended when missing so the splitting loop below also picks up
        ' the last line.
        If Right$(Line, Len(vbCrLf)) <> vbCrLf Then Line += vbCrLf

        'Creiamo il Dic Entity con Key = Extended Code e Data = Idx 
        EntityDic = New Dictionary(Of String, Integer)
        For Each AEntity In DD.Entities.Values
            EntityDic.Add(AEntity.Extended.ToUpper, AEntity.Idx)
        Next

        ' Cuts Line at each CRLF, consuming it from the front, and keeps only the trimmed lines
        ' that are not empty.
        Pi = InStr(Line, vbCrLf)
        If Pi = 0 Then Return Nothing
        While Pi > 0
            ln = Trim(Microsoft.VisualBasic.Left(Line, Pi - 1))
            If Not String.IsNullOrEmpty(ln) Then AllLinesList.Add(ln)
            Line = Mid(Line, Pi + Len(vbCrLf))
            Pi = InStr(Line, vbCrLf)
        End While

        Dim IsInSelect As Boolean = True

        For Each ln In AllLinesList
            If ln.ToUpper = "SELECT" Then
                IsInSelect = True
            ElseIf ln.ToUpper = "END_SELECT" Then
                IsInSelect = False
            Else
                'Divide Riga Script con | e crea array di dimensione pari al numero di catene
                Lns = ln.Split(Chr(34))
                'Pulisce casella ultime e rimane con lo stesso numero di catene
                '(1 in meno rispetto numero pipe) 
                Lns2 = ArrayClean(Lns)

                ' Example: the line "CUSTOMER" "A1" "B2" splits on quotes into "", "CUSTOMER", "
                ' ", "A1", " ", "B2", ""; ArrayClean compacts Lns in place to CUSTOMER, A1, B2 and
                ' returns the upper-cased copy, so Lns2(0) is the entity code and Lns(1) onward
                ' are the element tokens in their original case.
                If IsInSelect AndAlso EntityDic.ContainsKey(Lns2(0)) Then
                    Dim US As New UserSelection
                    US.EntityIdx = EntityDic(Lns2(0))
                    ClientFilter.Add(US)
                    ' An EntityElementsList is built for each selection line in database DbName,
                    ' and each token after the entity is matched against it by code or
                    ' description; a token that matches nothing adds no element.
                    AEntity = DD.GetEntity(EntityDic(Lns2(0)))
                    Dim EntityList As New BoardClientLibrary.DataStructures.EntityElementsList(AEntity, DbName)
                    For Pi = 1 To UBound(Lns)
                        StringElem = Trim(Lns(Pi))
                        Dim HereElement As Element = EntityList.GetElementByCodeOrDescription(StringElem)
                        If Not IsNothing(HereElement) Then
                            US.ElementsList.Add(New UserSelectionElement(HereElement.Idx))
                        End If
                    Next
                End If

            End If
        Next

        ' An empty list comes back when no line names a known entity.
        Return ClientFilter
    End Function
    ''' <summary>
    ''' Builds a CoreLayout from a script one trimmed line at a time: the first word picks the
    ''' command, lines inside Select ... End Select are skipped, and End Table stops the scan.
    ''' Database fills the cube and entity maps, Table sets the title, ByRow, ByColumn and ByPage
    ''' add known entities to the axes, and each Show line adds at most one block.
    ''' GetCoreLayoutBlock then reads that block's options from the same line. Unknown keywords and
    ''' unknown names are ignored rather than reported.
    ''' </summary>
    Public Function GetCoreLayout(ByVal DD As DataDictionary, ByVal Query As String) As CoreLayout
        Dim MyLay As New CoreLayout
        Dim Pi As Integer
        Dim Line As String
        Dim StringElem As String
        Dim StringRef As String
        Dim Idx As Integer
        Dim SPC As Boolean
        Dim ln As String
        Dim Lns As String()
        Dim Lns2 As String()
        Dim AllLinesList As List(Of String)
        Dim AEntity As Entity
        Dim ACube As Cube

        ln = ""
        AllLinesList = New List(Of String)
        'Pulisce la query da eventuali Tab, Converte |

        Line = Query
        ' Tabs are deleted rather than replaced by spaces, so a command word must be followed by a
        ' space: SHOW<tab>"SALES" becomes SHOW"SALES", whose first word is not SHOW.
        Line = Replace(Line, vbTab, "")
        If InStr(Line, "|") > 0 Then Line = Replace(Line, "|", vbCrLf)
        ' Both two-word closers become single words so the first-word switch below can match them.
        Line = ReplaceIgnoringCase(Line, "END TABLE", "END_TABLE")
        Line = ReplaceIgnoringCase(Line, "END SELECT", "END_SELECT")
        If Right$(Line, Len(vbCrLf)) <> vbCrLf Then Line += vbCrLf

        'Creiamo il Dic Entity con Key = Extended Code e Data = Idx 
        Static CubeDic As New Dictionary(Of String, String)
        'Cube Ext code, Cube Name
        Static EntityDic As New Dictionary(Of String, Integer)


        ' Same splitting as in GetClientFilter: Line is consumed from the front at each CRLF and
        ' only trimmed lines that are not empty are kept.
        Pi = InStr(Line, vbCrLf)
        If Pi = 0 Then Return Nothing
        While Pi > 0
            ln = Trim(Microsoft.VisualBasic.Left(Line, Pi - 1))
            If Not String.IsNullOrEmpty(ln) Then AllLinesList.Add(ln)
            Line = Mid(Line, Pi + Len(vbCrLf))
            Pi = InStr(Line, vbCrLf)
        End While

        Dim IsInSelect As Boolean
        Dim OpenSingleCumul As Boolean
        ' OpenComulX is set by a ByColumn line containing NOTOTALS and then overrides the total
        ' mode of every block added by later Show lines.
        Dim OpenComulX As Boolean
        Dim FirstWord As String
        ' BlockPos holds the block count before the current line, so a Show line that added a
        ' block is detected by comparing counts afterwards.
        Dim BlockPos As Short
        Dim HereString As String

        IsInSelect = False
        OpenSingleCumul = False
        OpenComulX = False

        For Each ln In AllLinesList
            ' Bare Select and End Select lines toggle IsInSelect, which starts False here, so only
            ' lines between them are skipped.
            If ln.ToUpper = "SELECT" Then
                IsInSelect = True
            ElseIf ln.ToUpper = "END_SELECT" Then
                IsInSelect = False
            Else
                'Divide Riga Script con | e crea array di dimensione pari al numero di catene
                Lns = ln.Split(Chr(34))
                'Pulisce casella ultime e rimane con lo stesso numero di catene
                '(1 in meno rispetto numero pipe) 
                Lns2 = ArrayClean(Lns)
                ' Lines inside a Select block carry client filters, which GetClientFilter reads;
                ' here they contribute nothing to the layout.
                If IsInSelect Then Continue For
                BlockPos = MyLay.Blocks.Count
                'FirstWord determina Tipo di Comando
                If InStr(ln, " ") = 0 Then
                    FirstWord = Trim(ln.ToUpper)
                Else
                    ' FirstWord is the upper-cased text before the first space, e.g. Show "SALES"
                    ' dec 2 gives SHOW.
                    FirstWord = Trim(Microsoft.VisualBasic.Left(ln, InStr(ln, " ") - 1)).ToUpper
                End If

                Select Case FirstWord
                    Case "DATABASE"
                        'CASO DATABASE
                        'Catene VB------------------Catene IT------------------
                        'Lns(0) Name comando			'DATABASE
                        'Lns(1) DB name Esterno		'"DB_NAME"

                        HereString = Lns(1)


                        'END CASO DATABASE-----------------------------------------------

                        MyLay.DatabaseName = HereString

                        ' CubeDic (extended code to upper-cased cube name) and EntityDic (extended
                        ' code to Idx) are Static locals, so they outlive this call and are shared
                        ' by every caller; they are refilled only here. A script must therefore
                        ' give Database before any ByRow, ByColumn, ByPage or Show line, or those
                        ' lines are matched against the maps left by the previous script, which
                        ' are empty on the first call.
                        CubeDic.Clear()
                        EntityDic.Clear()

                        ' Cube names are stored upper-cased, so InfocubeBlock.CubeName always
                        ' comes out in upper case.
                        For Each ACube In DD.Cubes
                            CubeDic.Add(ACube.Extended.ToUpper, ACube.Name.ToUpper)
                        Next

                        For Each AEntity In DD.Entities.Values
                            EntityDic.Add(AEntity.Extended.ToUpper, AEntity.Idx)
                        Next

                    Case "TABLE"
                        'CASO TABLE
                        'Catene VB------------------Catene IT------------------
                        'Lns(0) Name comando			'TABLE
                        'Lns(1) Nome Esterno Table	    '"TABLE_NAME"

                        If UBound(Lns) > 0 Then
                            ' GetScript writes Table "Sales" ShowHeaders ..., which cleans to
                            ' Table, Sales, ShowHeaders ..., so Lns(1) is the title in its
                            ' original case.
                            HereString = Lns(1)
                        Else
                            HereString = String.Empty
                        End If
                        MyLay.Title = HereString

                        'END CASO TABLE-----------------------------------------------

                    Case "BYROW"
                        'CASO BYROW	
                        'Catene VB------------------Catene IT------------------
                        'Lns(0) Name comando			'BYROW
                        'Lns(1) Tipo Entità			    '"ANAGRAFICA"	 
                        'Lns(2) Tipo Entità			    '"DATA"
                        ' Ecc........
                        'Lns(n) Tipo Entità

                        For Pi = 1 To UBound(Lns)
                            ' Example: ByRow "CUSTOMER" "PRODUCT" NoTotals cleans to BYROW,
                            ' CUSTOMER, PRODUCT, NOTOTALS; indexes 1 to 3 are tried, the two
                            ' entities are added in order and NOTOTALS is skipped because no
                            ' entity has that code.
                            If EntityDic.ContainsKey(Lns2(Pi)) Then
                                MyLay.AddEntityByRow(EntityDic(Lns2(Pi)))
                            End If
                        Next

                        'Se la stringa originale (ln) contiene "NOTOTALS" Allora Down_Total = False
                        MyLay.DownTotal = (InStr(ln.ToUpper, "NOTOTALS") = 0)
                        ' NOTOTALS and HIDEEMPTYROWS are searched anywhere in the upper-cased
                        ' line, quoted names included, so an entity code containing either word
                        ' also switches the option.
                        MyLay.RowShowAll = (InStr(ln.ToUpper, "HIDEEMPTYROWS") = 0)

                        'END CASO BYROW-----------------------------------------------

                    Case "BYCOLUMN"

                        'CASO BYCOLUMN	
                        'Catene VB------------------Catene IT------------------
                        'Lns(0) Name comando			'BYCOLUMN
                        'Lns(1) Tipo Entità			    '"ANAGRAFICA"	 
                        'Lns(2) Tipo Entità			    '"DATA"
                        ' Ecc........
                        'Lns(n) Tipo Entità

                        For Pi = 1 To UBound(Lns)
                            If EntityDic.ContainsKey(Lns2(Pi)) Then
                                MyLay.AddEntityByCol(EntityDic(Lns2(Pi)))
                            End If
                        Next

                        'Se la stringa originale (ln) contiene "NOTOTALS" i blocchi non hanno totali
                        OpenComulX = (InStr(ln.ToUpper, "NOTOTALS") > 0)
                        ' As for ByRow, HIDEEMPTYCOLUMNS is a plain substring test on the whole
                        ' line.
                        MyLay.ColShowAll = (InStr(ln.ToUpper, "HIDEEMPTYCOLUMNS") = 0)

                        'END CASO BYCOLUMN-----------------------------------------------


                    Case "BYPAGE"

                        'CASO BYPAGE	
                        'Catene VB------------------Catene IT------------------
                        'Lns(0) Name comando			'BYPAGE
                        'Lns(1) Tipo Entità			    '"ANAGRAFICA"	 
                        'Lns(2) Tipo Entità			    '"DATA"
                        ' Ecc........
                        'Lns(n) Tipo Entità

                        For Pi = 1 To UBound(Lns)
                            ' Page entities keep the order of the line; unknown names are skipped
                            ' as for rows and columns.
                            If EntityDic.ContainsKey(Lns2(Pi)) Then
                                MyLay.AddEntityByPage(EntityDic(Lns2(Pi)))
                            End If
                        Next


                    Case "SHOW"

                        'CASO SHOW	
                        'Catene VB------------------Catene IT------------------
                        'Lns(0) Name comando			'SHOW
                        'Lns(1) Name Esterno Blocco		"TABLE_PRODUCT"

                        'ESEMPIO SHOW											                    'FUNCTION	DECIMALS
                        'SHOW	"TABLE_PRODUCT"	                                                        'Daily	            SPECIFIC
                        'SHOW	"TABLE_PRODUCT" @MT "VARIANCE TO LAST YEAR" 							'Monthly	        SPECIFIC
                        'SHOW	"TABLE_PRODUCT"	@Forecast "ACTUAL + 12 MONTHS FORECAST" DEC 0			'Forecast	        0
                        'SHOW	"TABLE_PRODUCT"	@Trend "TREND - TOTAL UNITS EACH 13 MONTHS " DEC 0		'Trend	            3
                        'SHOW	"RULE_REVDETAIL_TYPE"													'RuleBlock	        SPECIFIC
                        'SHOW	"Cumulated Vertical %"													'RankingBlock	    N.A.
                        'SHOW	Col% Heading	"COLUMN PERCENTAGE" DEC 0 										  'Vertical %	        0
                        'SHOW	CumVert% Heading	"CUMULATED %" DEC 0 										  'Cumulated Vertical %	        0
                        'SHOW	Count Heading	"COUNTERS" DEC 0 										  'Counter	        0
                        'SHOW	CumCount% Heading	"CUMULATED COUNT %" DEC 0										  'Cumulated Counter %	        0
                        'SHOW	CumVal	Heading	"CUMULATED VALUES" DEC 0										  'Cumulated Value	        0
                        'SHOW	80-95 Heading	"80-95 RANKING" DEC 0										  '80-95 Ranking 	        0

                        SPC = False
                        ' Re-splitting gives the same Lns and Lns2 as above. Lns2(1) is the first
                        ' token after the command, usually the quoted name, and it decides the
                        ' block kind in this order: cube, entity, the word Rule, ranking name,
                        ' algorithm text.
                        Lns = ln.Split(Chr(34))
                        Lns2 = ArrayClean(Lns)

                        Dim NewBlock As InfocubeBlock

                        ' Example: Show "SALES" @ymt dec 2 cleans to SHOW, SALES, @YMT DEC 2; if
                        ' SALES is a cube extended code, an InfocubeBlock for that cube is
                        ' appended.
                        If CubeDic.ContainsKey(Lns2(1)) Then
                            'CASO CUBO
                            'Crea Nuovo Blocco datablock|Aggiunge Blocco a Lay| Setta Parameters del Blocco

                            NewBlock = New InfocubeBlock
                            MyLay.AddBlock(NewBlock)
                            ' Position is the zero-based index the block gets in MyLay.Blocks;
                            ' GetScript later orders blocks by it, so positions must stay
                            ' contiguous from 0.
                            NewBlock.Position = MyLay.Blocks.Count - 1
                            NewBlock.CubeName = CubeDic(Lns2(1))

                        ElseIf EntityDic.ContainsKey(Lns2(1)) Then

                            Dim NewEntityBlock As New EntityBlock
                            MyLay.AddBlock(NewEntityBlock)
                            NewEntityBlock.Position = MyLay.Blocks.Count - 1

                            ' An entity code in that place makes an EntityBlock for that entity,
                            ' e.g. Show "CUSTOMER" DisplayCode.
                            NewEntityBlock.EntityIdx = EntityDic(Lns2(1))

                        ElseIf Lns2(1) = "RULE" Then
                            ' The Rule branch is taken only when the token after Show is exactly
                            ' Rule. ParseText then returns the first quoted text after the first
                            ' occurrence of Rule in the line, and that text is compared with
                            ' DD.RulesList ignoring case.
                            StringElem = ParseText("Rule", ln)

                            'E' UNA RULE
                            'STO CERCANDO IL TESTO COMPLESSIVO DELLA REGOLA
                            If String.IsNullOrEmpty(StringElem) Then Exit Select


                            ' Exit Select above leaves the whole Select Case FirstWord, so an
                            ' empty rule text adds no block and reads no options; the RuleBlock is
                            ' added only when a matching rule is found, otherwise the line adds
                            ' nothing.
                            Dim RuleItems As New RuleBlock

                            'CERCA LA REGOLA
                            For Each Idx In DD.RulesList.Keys
                                If DD.RulesList(Idx).ToUpper = StringElem.ToUpper Then
                                    MyLay.AddBlock(RuleItems)
                                    RuleItems.Position = MyLay.Blocks.Count - 1
                                    RuleItems.RuleIdx = Idx
                                    Exit For
                                End If
                            Next

                        Else


                            ' Ranking names are compared lower-cased with spaces removed, so
                            ' GetScript's "Cumulated Counter %" becomes cumulatedcounter% and maps
                            ' back to CumulatedCounter.
                            Dim HereBlock As New RankingBlock
                            Dim HereRanktype As Integer = 0
                            HereString = Replace(LCase(Lns(1)), " ", String.Empty)

                            ' HereRanktype stays 0 when the text is no ranking name, which sends
                            ' the line on to the algorithm test below.
                            Select Case HereString

                                Case "vert%", "vertical%", "vert", "vertical"
                                    HereRanktype = 1
                                    StringRef = "Vertical %"
                                    HereBlock.RankingFunction = RankingFunctionsEnum.Vertical
                                    GoTo VisualText

                                Case "cumvert%", "cumulatedvertical%", "cumvert", "cumulatedvertical"
                                    HereRanktype = 2
                                    StringRef = "Cumulated Vertical %"
                                    HereBlock.RankingFunction = RankingFunctionsEnum.CumulatedVertical
                                    GoTo VisualText

                                Case "count", "counter"
                                    HereRanktype = 3
                                    StringRef = "Counter"
                                    HereBlock.RankingFunction = RankingFunctionsEnum.Counter

                                Case "cumcount%", "cumcounter%", "cumulatedcounter%", "cumcount", "cumcounter", "cumulatedcounter"
                                    HereRanktype = 4
                                    StringRef = "Cumulated Counter %"
                                    HereBlock.RankingFunction = RankingFunctionsEnum.CumulatedCounter

                                Case "cumval", "cumulatedvalue"
                                    HereRanktype = 5
                                    StringRef = "Cumulated Value"
                                    HereBlock.RankingFunction = RankingFunctionsEnum.CumulatedValue

                                Case "80-95", "80-95ranking"
                                    HereRanktype = 6
                                    StringRef = "80-95 Ranking"
                                    HereBlock.RankingFunction = RankingFunctionsEnum.Ranking80_95

                            End Select
VisualText:
                            ' A ranking block is added and SPC is set, which keeps the algorithm
                            ' test below from running.
                            If HereRanktype > 0 Then

                                MyLay.AddBlock(HereBlock)
                                HereBlock.Position = MyLay.Blocks.Count - 1
                                SPC = True
                            End If

                            ' Text that is not a ranking name becomes an AlgorithmBlock when it is
                            ' one character long or contains one of ( + - * / ^ &. For example,
                            ' "a+b" and "b" qualify, while "margin" does not and adds no block.
                            ' "80-95" is caught as a ranking first. The algorithm text keeps its
                            ' original case.
                            If SPC = False Then
                                SPC = (Len(Lns(1)) = 1) Or (InStr(Lns(1), "(")) > 0 Or (InStr(Lns(1), "+")) > 0 _
                                   Or (InStr(Lns(1), "-")) > 0 Or (InStr(Lns(1), "*")) > 0 Or (InStr(Lns(1), "/")) > 0
                                If Not SPC Then SPC = (InStr(Lns(1), "^")) > 0 Or (InStr(Lns(1), "&")) > 0

                                If SPC Then
                                    'E' UNA FORMULA ALGORITMICA
                                    Dim HereBlock_A As New AlgorithmBlock
                                    MyLay.AddBlock(HereBlock_A)
                                    HereBlock_A.Position = MyLay.Blocks.Count - 1
                                    HereBlock_A.Algorithm = Lns(1)

                                End If
                            End If


                        End If

                        ' Runs only when this line added a block. The new block always sits at the
                        ' end, takes the layout's database name and the defaults Factor 1 and
                        ' RowTotal True, and then GetCoreLayoutBlock may change them from the
                        ' line's options.
                        If BlockPos <> MyLay.Blocks.Count Then

                            Dim AddedBlock As Block
                            ' GetBlockByPos(Count - 1) returns the block this line appended, since
                            ' every kind of block above is added at the end.
                            AddedBlock = MyLay.GetBlockByPos(MyLay.Blocks.Count - 1)

                            AddedBlock.DatabaseName = MyLay.DatabaseName
                            AddedBlock.Factor = 1
                            AddedBlock.RowTotal = True
                            GetCoreLayoutBlock(DD, MyLay, AddedBlock, ln, Lns, Lns2, EntityDic)

                            If OpenSingleCumul Then AddedBlock.RowTotal = False
                            ' Applied after the line's own options, so a ByColumn NoTotals
                            ' overrides them: algorithm blocks get Recalc and every other block
                            ' NoTotals.
                            If OpenComulX Then
                                If TypeOf AddedBlock Is AlgorithmBlock Then AddedBlock.TotalMode = TotalModeEnum.Recalc Else AddedBlock.TotalMode = TotalModeEnum.NoTotals
                            End If

                            BlockPos = MyLay.Blocks.Count
                        End If

                        'END CASO SHOW-----------------------------------------------------------

                    Case "SELECT"
                        ' Reached only for lines whose first word is Select but which carry more
                        ' text, since a bare Select line is handled before this switch; such a
                        ' line also opens a Select section.
                        IsInSelect = True

                    Case "END_SELECT"
                        IsInSelect = False

                    Case "END_TABLE"
                        ' Outside a Select block, End Table ends the scan, and lines after it are
                        ' not read.
                        Exit For

                    Case ""
                        'IGNORA LA RIGA VUOTA
                End Select

            End If

        Next

        Return MyLay

    End Function
    ''' <summary>
    ''' Reads the options of one Show line into the block just added and into layout-wide settings.
    ''' Keywords are found by substring search on the upper-cased line Cmd, and their values through
    ''' ParseValue, ParseText and ParseDelimiters, so later tests overwrite earlier ones. RULE
    ''' replaces a Heading, NOTOTAL replaces RECALC, and a later block's Sort or Filter replaces an
    ''' earlier block's. EntityDic is the caller's map from upper-cased extended codes to entity
    ''' indexes.
    ''' </summary>
    Private Sub GetCoreLayoutBlock(ByVal DD As DataDictionary, ByRef Lay As CoreLayout, ByRef Blk As Block, ByVal Row As String, ByVal RowItems() As String, ByVal RowItemsU() As String, ByVal EntityDic As Dictionary(Of String, Integer))
        Dim Pi As Integer
        Dim Pk As Integer
        Dim Cmd As String = Row.ToUpper
        Dim RuleName As String
        Dim RuleIdx As Integer

        ' ParseText returns the first quoted text after " @", and that text picks the function;
        ' e.g. @"ycv" gives YearCumulated and @"py" sets only PreviousYear. The casts assume Blk
        ' is an InfocubeBlock, so these options belong on cube lines.
        If InStr(Row, " @") > 0 Then
            Dim HereFunction As String = ParseText(" @", Row)
            Select Case HereFunction.ToLower
                Case "pp"
                    DirectCast(Blk, InfocubeBlock).Function = BlockFunction.ProgressivePeriod
                    DirectCast(Blk, InfocubeBlock).PreviousYear = False
                Case "py"
                    DirectCast(Blk, InfocubeBlock).PreviousYear = True
                Case "ycv"
                    DirectCast(Blk, InfocubeBlock).Function = BlockFunction.YearCumulated
                Case "ymt"
                    DirectCast(Blk, InfocubeBlock).Function = BlockFunction.YearMobileTotal
                Case "yma"
                    DirectCast(Blk, InfocubeBlock).Function = BlockFunction.YearMobileAverage
                Case "lastvalue"
                    DirectCast(Blk, InfocubeBlock).Function = BlockFunction.LastValue
                Case "trend"
                    DirectCast(Blk, InfocubeBlock).Function = BlockFunction.Trend
                Case "forecast"
                    DirectCast(Blk, InfocubeBlock).Function = BlockFunction.Forecast
            End Select

            ' @fy and @icp are searched anywhere in the lower-cased line and take effect only with
            ' the functions listed; e.g. a YearMobileTotal block with @fy gets FiscalYear, while a
            ' Trend block ignores @fy.
            Select Case DirectCast(Blk, InfocubeBlock).Function
                Case BlockFunction.YearMobileTotal, BlockFunction.YearMobileAverage, BlockFunction.YearCumulated
                    If InStr(Row.ToLower, "@fy") > 0 Then DirectCast(Blk, InfocubeBlock).FiscalYear = True
                Case BlockFunction.Trend, BlockFunction.Forecast
                    If InStr(Row.ToLower, "@icp") > 0 Then DirectCast(Blk, InfocubeBlock).IgnoreCurrentPeriod = True
            End Select
        End If

        'VBEB da PARSING ROW
        If InStr(Cmd, " DIVIDEBY") > 0 Then Blk.Factor = ParseValue(" divideby", Row)

        'VBEB da PARSING ROW
        If InStr(Cmd, " DEC ") > 0 Then Blk.DecDigits = ParseValue(" dec ", Row)

        'VBEB da PARSING ROW
        If (InStr(Cmd + " ", " RED ") > 0 And InStr(Cmd + " ", " GREEN ") > 0) Then
            ' Both RED and GREEN must be present; BLOCKS then refines the alert type. Each may
            ' also end the line, as GetScript writes them.
            Blk.AlertType = AlertTypeEnum.PositiveNegative
            If InStr(Cmd + " ", " BLOCKS ") > 0 Then Blk.AlertType = AlertTypeEnum.PositiveNegativeByBlocks
        End If

        'VBEB da PARSING ROW
        Select Case True
            ' Only " HEADING " with a space on each side matches. The heading is the first quoted
            ' text after it, so Heading "Net Sales"; dec 2 gives Net Sales. A RULE option further
            ' down overwrites it.
            Case InStr(Cmd, " HEADING ") > 0
                Blk.Heading = ParseText(" heading ", Row)
        End Select

        'VBEB da GESTIONE N.RECALC
        If TypeOf Blk Is AlgorithmBlock And InStr(Cmd, " RECALC") > 0 Then
            Blk.TotalMode = TotalModeEnum.Recalc
        End If

        ' NOTOTAL applies to every kind of block. RECALC above is applied only to algorithm blocks.
        If (InStr(Cmd, "NOTOTAL") > 0) Then Blk.TotalMode = TotalModeEnum.NoTotals
        ' Like NOTOTAL, these flags are substring tests without a leading space, so they also
        ' match inside quoted names or algorithm text.
        If (InStr(Cmd, "NOROWTOTALS") > 0) Then Blk.RowTotal = False
        If (InStr(Cmd, "SHOWZEROS") > 0) Then Blk.HideZeros = False
        If (InStr(Cmd, "HIDDENBLOCK") > 0) Then Blk.Hidden = True

        If TypeOf Blk Is AlgorithmBlock Then
            ' When several As words appear, the last test that matches wins, in the order
            ' AsNumber, AsText, AsDate, AsPicture.
            If (InStr(Cmd, "ASNUMBER") > 0) Then DirectCast(Blk, AlgorithmBlock).AlgoType = AlgoTypeEnum.AsNumber
            If (InStr(Cmd, "ASTEXT") > 0) Then DirectCast(Blk, AlgorithmBlock).AlgoType = AlgoTypeEnum.AsText
            If (InStr(Cmd, "ASDATE") > 0) Then DirectCast(Blk, AlgorithmBlock).AlgoType = AlgoTypeEnum.AsDate
            If (InStr(Cmd, "ASPICTURE") > 0) Then DirectCast(Blk, AlgorithmBlock).AlgoType = AlgoTypeEnum.AsPicture
        End If

        If TypeOf Blk Is EntityBlock Then
            ' DISPLAYCODE is also a prefix of DISPLAYCODEANDDESCRIPTION, so the combined test runs
            ' last and overrides CodeOnly for that word.
            If (InStr(Cmd, "DISPLAYCODE") > 0) Then DirectCast(Blk, EntityBlock).DispMode = EntitiesRelationshipsModeEnum.CodeOnly
            If (InStr(Cmd, "DISPLAYDESCRIPTION") > 0) Then DirectCast(Blk, EntityBlock).DispMode = EntitiesRelationshipsModeEnum.DescriptionOnly
            If (InStr(Cmd, "DISPLAYCODEANDDESCRIPTION") > 0) Then DirectCast(Blk, EntityBlock).DispMode = EntitiesRelationshipsModeEnum.CodeAndDescription
        End If

        'VBEB da PARSING ROW
        If InStr(Cmd, " SORT") > 0 Then
            ' Each block whose line contains Sort replaces the layout's SortBlock, so the last
            ' such line wins; without ASCENDING the direction is left as it was.
            Lay.SortBlock = Blk
            If InStr(Cmd, " ASCENDING") > 0 Then Lay.Sort.SortDirection = AscDesc.Ascending

            'VBEB da PARSING ROW
            If InStr(Cmd, " KEEPTOP ") > 0 Then
                ' KeepTop 10; yields 10 through ParseValue, and KeepTotals follows whether that
                ' number is positive.
                Lay.Sort.KeepTop = CInt(ParseValue(" KeepTop ", Row))
                Lay.Sort.KeepTotals = (Lay.Sort.KeepTop > 0)
            End If
        End If

        'VBEB da PARSING ROW
        If InStr(Cmd, " RULE") > 0 Then
            ' ParseText works on the upper-cased Cmd, so Rule "Margin" yields MARGIN; the match
            ' with RulesList ignores case, and the block takes the rule index and uses the stored
            ' rule text as its heading.
            RuleName = ParseText(" RULE ", Cmd)

            'E' UNA RULE
            'STO CERCANDO IL TESTO COMPLESSIVO DELLA REGOLA
            If Not String.IsNullOrEmpty(RuleName) Then
                'VBEB da PARSING ROW
                'CERCA LA REGOLA
                For Each RuleIdx In DD.RulesList.Keys
                    If DD.RulesList(RuleIdx).ToUpper = RuleName.ToUpper Then
                        'DI BUFFER GLI DA LE PROPRIETA'
                        Blk.RuleIdx = RuleIdx
                        Blk.Heading = DD.RulesList(RuleIdx)
                        Exit For
                    End If
                Next
            End If
        End If

        'VBEB da PARSING ROW
        If InStr(Cmd, " REFERTO") > 0 Then
            ' Example: ReferTo["CUSTOMER":{12}"PRODUCT":{7}] gives the text between the brackets,
            ' which splits on quotes and cleans to CUSTOMER, :{12}, PRODUCT, :{7}. Each entity
            ' token takes its element index from the braces of the token after it, read with Val.
            ' So CUSTOMER becomes ReferA with element 12 and PRODUCT becomes ReferB with element
            ' 7, while tokens that are not entity codes are skipped.
            Dim options As String = ParseDelimiters(" REFERTO", Cmd, "[", "]")
            'Entité 1 riconosciuta da VALORI che sono dentro Options
            Dim ReferAB As String() = options.Split(Chr(34))
            'Pulisce casella ultime e rimane con lo stesso numero di catene
            '(1 in meno rispetto numero pipe) 
            ReferAB = ArrayClean(ReferAB)

            ' Counts entities already assigned; a fourth entity reaches Case Else and ends the
            ' loop, so at most A, B and C are set.
            Dim CounterOfRefer As Short = 0
            For Pi = 0 To UBound(ReferAB)

                If Not EntityDic.ContainsKey(ReferAB(Pi).ToUpper) Then Continue For

                Dim ReferElement As String = ParseDelimiters(":", ReferAB(Pi + 1), "{", "}")

                Select Case CounterOfRefer
                    Case 0
                        Blk.ReferA = DD.GetEntity(EntityDic(ReferAB(Pi).ToUpper))
                        Blk.ReferElemAIdx = Val(ReferElement)
                    Case 1
                        Blk.ReferB = DD.GetEntity(EntityDic(ReferAB(Pi).ToUpper))
                        Blk.ReferElemBIdx = Val(ReferElement)
                    Case 2
                        Blk.ReferC = DD.GetEntity(EntityDic(ReferAB(Pi).ToUpper))
                        Blk.ReferElemCIdx = Val(ReferElement)
                    Case Else
                        Exit For
                End Select
                CounterOfRefer += 1
            Next Pi
        End If

        'VBEB da PARSING ROW
        If InStr(Cmd, " TOTALBY") > 0 Then
            ' TotalBy["CUSTOMER" "REGION"] cleans to CUSTOMER and REGION, and each known entity is
            ' appended to both TotalByIdxs and TotalBy in that order; a name given twice is
            ' appended twice.
            Dim options As String = ParseDelimiters(" TOTALBY", Cmd, "[", "]")
            'Entité 1 riconosciuta da VALORI che sono dentro Options
            Dim TotalByItems As String() = options.Split(Chr(34))
            'Pulisce casella ultime e rimane con lo stesso numero di catene
            '(1 in meno rispetto numero pipe) 
            TotalByItems = ArrayClean(TotalByItems)

            For Pi = 0 To UBound(TotalByItems)
                If EntityDic.ContainsKey(TotalByItems(Pi).ToUpper) Then
                    Blk.TotalByIdxs.Add(EntityDic(TotalByItems(Pi).ToUpper))
                    Blk.TotalBy.Add(DD.GetEntity(EntityDic(TotalByItems(Pi).ToUpper)))
                End If
            Next
        End If

        'VBEB da PARSING ROW
        If InStr(Cmd, " DETAILBY") > 0 Then
            'Cerca Opzioni di DetailBy
            Dim options As String = ParseDelimiters(" DETAILBY", Cmd, "[", "]")

            ' ParseDelimiters narrows DetailBy["REGION"] to REGION, the first quoted name; because
            ' Cmd is upper-cased it matches the upper-case EntityDic keys, and any further names
            ' inside the brackets are ignored.
            If EntityDic.ContainsKey(options) Then
                ' DETAILCC 
                Blk.DetailBy = DD.GetEntity(EntityDic(options))
                Blk.DetailByIdx = EntityDic(options)
            End If

        End If

        If InStr(Cmd, " FILTER") > 0 Then

            Dim FilterString As String

            ' The filter text is taken after the first FILTER in the line, between the first ( and
            ' the next ), then stripped of = signs and spaces, so Filter(>= 10 ; < 50) becomes
            ' >10;<50.
            FilterString = ParseDelimiters("FILTER", Row, "(", ")")

            If InStr(FilterString, "=") > 0 Then FilterString = Replace(FilterString, "=", "")
            If InStr(FilterString, " ") > 0 Then FilterString = Replace(FilterString, " ", "")
            Dim FA As String
            Dim FB As String
            Dim FL As String
            Dim FH As String

            ' With ;or; or ;and; inside, the text holds two ranges, FA before the word and FB
            ' after it, and both filters are tied to this block: >10;or;<50 gives FA >10 and FB
            ' <50 with FiltersAndOr set to OR.
            If InStr(FilterString, ";or;") > 0 Then

                FA = Microsoft.VisualBasic.Left(FilterString, InStr(FilterString, ";or;") - 1)
                FB = Mid(FilterString, InStr(FilterString, ";or;") + 4)

                Lay.FilterABlock = Blk
                Lay.FilterBBlock = Blk
                Lay.FiltersAndOr = AndOr.OR

            ElseIf InStr(FilterString, ";and;") > 0 Then
                FA = Microsoft.VisualBasic.Left(FilterString, InStr(FilterString, ";and;") - 1)
                FB = Mid(FilterString, InStr(FilterString, ";and;") + 5)

                Lay.FilterABlock = Blk
                Lay.FilterBBlock = Blk
                Lay.FiltersAndOr = AndOr.AND
            Else
                ' A leading or; or and; only sets how the two filters combine, and the rest is a
                ' single range in FA. GetScript writes that prefix on every Show line when both
                ' filters are enabled, and a line with no range after it changes nothing else.
                If Microsoft.VisualBasic.Left(FilterString, 3) = "or;" Then
                    FA = Trim(Mid(FilterString, 4))
                    FB = ""

                    Lay.FiltersAndOr = AndOr.OR
                ElseIf Microsoft.VisualBasic.Left(FilterString, 4) = "and;" Then
                    FA = Trim(Mid(FilterString, 5))
                    FB = ""

                    Lay.FiltersAndOr = AndOr.AND
                Else
                    FA = FilterString
                    FB = ""

                End If

            End If

            ' A range is either one bound with its sign, or two parts split by ";", where an
            ' unsigned first part gets ">" and an unsigned second part gets "<". Example: FA 10;50
            ' gives FL >10 and FH <50, while FA 10 alone has no sign and is dropped.
            If FA <> "" Then

                FL = Nothing
                FH = Nothing
                Dim VAL1 As Nullable(Of Double)
                Dim VAL2 As Nullable(Of Double)
                If InStr(FA, ";") > 0 Then
                    FL = Trim(Microsoft.VisualBasic.Left(FA, InStr(FA, ";") - 1))
                    If Microsoft.VisualBasic.Left(FL, 1) <> ">" And Microsoft.VisualBasic.Left(FL, 1) <> "<" Then
                        FL = ">" & FL
                    End If

                    FH = Trim(Mid(FA, InStr(FA, ";") + 1))
                    If Microsoft.VisualBasic.Left(FH, 1) <> ">" And Microsoft.VisualBasic.Left(FH, 1) <> "<" Then
                        FH = "<" & FH
                    End If
                Else
                    FL = Trim(FA)
                    If Microsoft.VisualBasic.Left(FL, 1) <> ">" And Microsoft.VisualBasic.Left(FL, 1) <> "<" Then
                        FL = Nothing
                    End If
                End If

                ' "<" values go to VAL1, the maximum, and ">" values to VAL2, the minimum,
                ' whichever part they come from; so >10;<50 gives MinValue 10 and MaxValue 50, and
                ' >10 alone leaves MaxValue without a value.
                If Microsoft.VisualBasic.Left(FL, 1) = "<" Then
                    VAL1 = Val(Mid(FL, 2))
                End If
                If Microsoft.VisualBasic.Left(FL, 1) = ">" Then
                    VAL2 = Val(Mid(FL, 2))
                End If
                If Microsoft.VisualBasic.Left(FH, 1) = "<" Then
                    VAL1 = Val(Mid(FH, 2))
                End If
                If Microsoft.VisualBasic.Left(FH, 1) = ">" Then
                    VAL2 = Val(Mid(FH, 2))
                End If

                If Not IsNothing(VAL1) Or Not IsNothing(VAL2) Then
                    ' Pk starts at zero on every call, so the first range on a line always goes to
                    ' FilterA, and a later block whose line yields a range replaces FilterABlock
                    ' and its bounds.
                    Pk += 1
                    If Pk = 1 Then
                        Lay.FilterABlock = Blk
                        Lay.FilterA.MinValue = VAL2
                        Lay.FilterA.MaxValue = VAL1
                    Else
                        Lay.FilterBBlock = Blk
                        Lay.FilterB.MinValue = VAL2
                        Lay.FilterB.MaxValue = VAL1
                    End If

                    ' FB is read the same way and, when it yields a bound, always fills FilterB,
                    ' whose block was set to this one when ;or; or ;and; was found.
                    If FB <> "" Then

                        FL = Nothing
                        FH = Nothing
                        VAL1 = Nothing
                        VAL2 = Nothing
                        If InStr(FB, ";") > 0 Then
                            FL = Trim(Microsoft.VisualBasic.Left(FB, InStr(FB, ";") - 1))
                            If Microsoft.VisualBasic.Left(FL, 1) <> ">" And Microsoft.VisualBasic.Left(FL, 1) <> "<" Then
                                FL = ">" & FL
                            End If

                            FH = Trim(Mid(FB, InStr(FB, ";") + 1))
                            If Microsoft.VisualBasic.Left(FH, 1) <> ">" And Microsoft.VisualBasic.Left(FH, 1) <> "<" Then
                                FH = "<" & FH
                            End If
                        Else
                            FL = Trim(FB)
                            If Microsoft.VisualBasic.Left(FL, 1) <> ">" And Microsoft.VisualBasic.Left(FL, 1) <> "<" Then
                                FL = Nothing
                            End If
                        End If

                        If Microsoft.VisualBasic.Left(FL, 1) = "<" Then
                            VAL1 = Val(Mid(FL, 2))
                        End If
                        If Microsoft.VisualBasic.Left(FL, 1) = ">" Then
                            VAL2 = Val(Mid(FL, 2))
                        End If
                        If Microsoft.VisualBasic.Left(FH, 1) = "<" Then
                            VAL1 = Val(Mid(FH, 2))
                        End If
                        If Microsoft.VisualBasic.Left(FH, 1) = ">" Then
                            VAL2 = Val(Mid(FH, 2))
                        End If

                        If Not IsNothing(VAL1) Or Not IsNothing(VAL2) Then
                            Pk += 1
                            Lay.FilterB.MinValue = VAL2
                            Lay.FilterB.MaxValue = VAL1
                        End If

                    End If

                End If

            End If

        End If


    End Sub

#End Region

#Region "Scripting Manager - Get Script Function"

    ''' <summary>
    ''' Writes a CoreLayout and the client filters for database DbName back as script text in the
    ''' syntax GetCoreLayout and GetClientFilter read. The order is Database, an optional Select
    ''' block, Table, ByPage, ByRow, ByColumn, one Show line per block in Position order, and End
    ''' Table. Cubes and entities are written as extended codes, and elements as quoted codes or
    ''' {index} tokens depending on IsMyComputer and the entity's Caching flag. Finally, runs of
    ''' spaces are collapsed and trailing semicolons are removed from every line.
    ''' </summary>
    Public Function GetScript(ByVal DbName As String, ByVal DD As DataDictionary, ByVal CoreLay As CoreLayout, ByVal HereFilters As ClientFilters) As String
        Dim ret As String
        Dim TxRow As String

        Dim OutputScript As List(Of String)
        Dim tmpstr As String

        ' Dictionary.Add throws here if two cube names are equal ignoring case.
        Dim CubeDic As New Dictionary(Of String, Cube)(StringComparer.OrdinalIgnoreCase)
        'Cube Name, Cube Object
        Dim EntityDic As Dictionary(Of Integer, String)
        'Entity Idx, Entity Extended Code
        Dim FCount As Integer
        Dim OrderedBlocks As SortedList(Of Integer, Block)

        For Each ACube In DD.Cubes
            CubeDic.Add(ACube.Name, ACube)
        Next

        EntityDic = New Dictionary(Of Integer, String)
        ' This EntityDic maps the other way, Idx to extended code in its stored case, and every
        ' entity index used by the layout or filters must be present or the lookup throws
        ' KeyNotFoundException.
        For Each AEntity As Entity In DD.Entities.Values
            EntityDic.Add(AEntity.Idx, AEntity.Extended)
        Next

        ' Blocks are keyed by Position + 1 and read back for keys 1 to FCount, so positions must
        ' be exactly 0 to Count - 1: a duplicate makes SortedList.Add throw and a gap makes a
        ' later lookup fail.
        FCount = CoreLay.Blocks.Count
        OrderedBlocks = New SortedList(Of Integer, Block)
        For Each AX In CoreLay.Blocks.Values
            OrderedBlocks.Add(AX.Position + 1, AX)
        Next

        OutputScript = New List(Of String)

        ' With DbName SALESDB this writes Database "SALESDB", which GetCoreLayout reads back as
        ' the database name.
        TxRow = "Database " + ap2 + DbName + ap2
        OutputScript.Add(TxRow)

        ' SELECT
        OutputScript.Add(String.Empty)

        ' The Select block is written only when the filters hold at least one selection for
        ' DbName; each selection becomes one indented line with the entity code followed by its
        ' elements, e.g. "CUSTOMER" {12} {15}.
        If Not IsNothing(HereFilters) Then
            If Not IsNothing(HereFilters.Selections) Then
                If HereFilters.Selections.Count > 0 Then
                    If Not IsNothing(HereFilters.Selections(DbName)) Then
                        If HereFilters.Selections(DbName).Count > 0 Then
                            TxRow = "Select"
                            OutputScript.Add(TxRow)
                            For Each AX In HereFilters.Selections(DbName)
                                TxRow = ind & ap2 & EntityDic(AX.EntityIdx) & ap2
                                ' Quoted element codes are resolved through EntityElementsList
                                ' only when IsMyComputer is False and the entity has Caching set;
                                ' every other case writes raw indexes in braces.
                                If Not IsMyComputer And DD.GetEntity(AX.EntityIdx).Caching Then
                                    Dim ElemList As New List(Of Integer)
                                    For Each AXEl In AX.ElementsList
                                        ElemList.Add(AXEl.ElementIdx)
                                    Next
                                    Dim EntityList As New BoardClientLibrary.DataStructures.EntityElementsList(DD.GetEntity(AX.EntityIdx), DbName, Nothing, BoardUtilities.SearchOption.Starting)
                                    For Each ElementCode In EntityList.GetElementCodes(ElemList)
                                        TxRow += " " & ap2 & ElementCode & ap2
                                    Next
                                Else
                                    For Each AXEl In AX.ElementsList
                                        TxRow += " {" & AXEl.ElementIdx.ToString & "}"
                                    Next
                                End If
                                OutputScript.Add(TxRow)
                            Next AX
                            TxRow = "End Select"
                            OutputScript.Add(TxRow)
                            OutputScript.Add(String.Empty)
                        End If
                    End If
                End If
            End If
        End If

        ' Without a title the line starts with the bare word Table, which GetCoreLayout reads as
        ' an empty title.
        If String.IsNullOrEmpty(CoreLay.Title) Then
            TxRow = "Table"
        Else
            TxRow = "Table " + ap2 + CoreLay.Title + ap2
        End If
        ' The display options on the Table line are fixed text; GetCoreLayout reads only the
        ' quoted title from it.
        TxRow += " ShowHeaders ShowHorizontalGrid ShowVerticalGrid Indent 10"
        OutputScript.Add(TxRow)

        'ByPage
        If Not IsNothing(HereFilters) Then
            If Not IsNothing(HereFilters.Pages) Then
                If HereFilters.Pages.Count > 0 Then
                    If Not IsNothing(HereFilters.Pages(DbName)) Then
                        If HereFilters.Pages(DbName).Count > 0 Then
                            TxRow = ind & "ByPage"
                            For Each AX In HereFilters.Pages(DbName)
                                TxRow += " " & ap2 & EntityDic(AX.EntityIdx) & ap2
                            Next AX
                            OutputScript.Add(TxRow)
                        End If
                    End If
                End If
            End If
        End If

        ' By Row
        If CoreLay.ByRowIdx.Count > 0 Then
            ' NoTotals and HideEmptyRows are written only when the layout turns them off, the
            ' inverse of how GetCoreLayout sets DownTotal and RowShowAll.
            TxRow = ind + "ByRow"
            For Each AXEntity In CoreLay.ByRowIdx
                TxRow += " " + ap2 + EntityDic(AXEntity) + ap2
            Next

            If Not CoreLay.DownTotal Then TxRow += " NoTotals"
            If Not CoreLay.RowShowAll Then TxRow += " HideEmptyRows"
            OutputScript.Add(TxRow)

        End If

        ' By Column
        If CoreLay.ByColIdx.Count > 0 Then
            TxRow = ind + "ByColumn"
            For Each AXEntity In CoreLay.ByColIdx
                TxRow += " " + ap2 + EntityDic(AXEntity) + ap2
            Next
            ' No NoTotals is written on ByColumn; column totals go out per block as NoTotals or
            ' Recalc on each Show line.
            If Not CoreLay.ColShowAll Then TxRow += " HideEmptyColumns"
            OutputScript.Add(TxRow)
        End If

        OutputScript.Add(String.Empty)

        ' Pi runs over the SortedList keys 1 to FCount, so OrderedBlocks(Pi) is the block at
        ' Position Pi - 1.
        For Pi = 1 To FCount

            Dim HereText As String
            TxRow = ind + "Show"

            If OrderedBlocks(Pi).IsDataBlock Then
                Dim DataB As InfocubeBlock
                DataB = DirectCast(OrderedBlocks(Pi), InfocubeBlock)
                ' The block stores the cube name, but the script needs the extended code. It is
                ' looked up through CubeDic, which is keyed by the cube name ignoring case, since
                ' GetCoreLayout stores it upper-cased.
                TxRow += " " + ap2 + CubeDic(DataB.CubeName).Extended + ap2

                HereText = String.Empty
                ' Cube options are chained without spaces: previous year with the Normal function
                ' gives @py, YearMobileTotal with FiscalYear gives @ymt@fy, and Trend with
                ' IgnoreCurrentPeriod gives @trend@icp.
                If DataB.PreviousYear Then
                    If DataB.Function = BlockFunction.Normal Then
                        HereText = "@py"
                    Else
                        HereText = "@"
                    End If
                End If

                Select Case DataB.Function
                    Case BlockFunction.Forecast : HereText += "@forecast"
                    Case BlockFunction.LastValue : HereText += "@lastvalue"
                    Case BlockFunction.ProgressivePeriod : HereText += "@pp"
                    Case BlockFunction.PreviousYear : HereText += "@py"
                    Case BlockFunction.Trend : HereText += "@trend"
                    Case BlockFunction.YearCumulated : HereText += "@ycv"
                    Case BlockFunction.YearMobileAverage : HereText += "@yma"
                    Case BlockFunction.YearMobileTotal : HereText += "@ymt"
                End Select

                Select Case DataB.Function
                    Case BlockFunction.YearCumulated, BlockFunction.YearMobileAverage, BlockFunction.YearMobileTotal
                        If DataB.FiscalYear Then HereText += "@fy"
                    Case BlockFunction.Forecast, BlockFunction.Trend
                        If DataB.IgnoreCurrentPeriod Then HereText += "@icp"
                End Select

                If Not String.IsNullOrEmpty(HereText) Then TxRow += " " & HereText

            ElseIf OrderedBlocks(Pi).IsEntityBlock Then

                TxRow += " " + ap2 + EntityDic(DirectCast(OrderedBlocks(Pi), EntityBlock).EntityIdx) + ap2

                ' Multidimensional writes no display word, so reading the line back sets no
                ' display mode.
                Select Case DirectCast(OrderedBlocks(Pi), EntityBlock).DispMode

                    Case EntitiesRelationshipsModeEnum.CodeAndDescription
                        TxRow += " DisplayCodeAndDescription"
                    Case EntitiesRelationshipsModeEnum.CodeOnly
                        TxRow += " DisplayCode"
                    Case EntitiesRelationshipsModeEnum.Multidimensional

                    Case EntitiesRelationshipsModeEnum.DescriptionOnly
                        TxRow += " DisplayDescription"

                End Select

            ElseIf OrderedBlocks(Pi).IsAlgorithmBlock Then
                ' The algorithm text is written in quotes as stored, e.g. "a+b"; AsNumber adds
                ' nothing after it.
                TxRow += " " + ap2 + DirectCast(OrderedBlocks(Pi), AlgorithmBlock).Algorithm + ap2
                If DirectCast(OrderedBlocks(Pi), AlgorithmBlock).AlgoType <> AlgoTypeEnum.AsNumber Then
                    TxRow += " as  " & DirectCast(OrderedBlocks(Pi), AlgorithmBlock).AlgoType.ToString
                End If

                Select Case DirectCast(OrderedBlocks(Pi), AlgorithmBlock).AlgoType
                    Case AlgoTypeEnum.AsDate
                        TxRow += " AsDate"
                    Case AlgoTypeEnum.AsNumber
                    Case AlgoTypeEnum.AsPicture
                        TxRow += " AsPicture"
                    Case AlgoTypeEnum.AsText
                        TxRow += " AsText"
                End Select

            ElseIf OrderedBlocks(Pi).IsRuleBlock Then

                Dim HereRule As RuleBlock = DirectCast(OrderedBlocks(Pi), RuleBlock)
                ' A rule block is written as Show followed by "Rule " and the rule text, both
                ' inside one pair of quotes.
                TxRow += " " + ap2 + "Rule " + DD.RulesList(HereRule.RuleIdx).ToString + ap2

            ElseIf OrderedBlocks(Pi).IsRankingBlock Then
                Dim HereRanking As RankingBlock

                HereRanking = DirectCast(OrderedBlocks(Pi), RankingBlock)
                ' The names written here match the cases GetCoreLayout accepts once they are
                ' lower-cased and stripped of spaces, e.g. "80-95 Ranking" becomes 80-95ranking.
                Select Case HereRanking.RankingFunction
                    Case RankingFunctionsEnum.Counter : tmpstr = "Counter"
                    Case RankingFunctionsEnum.CumulatedCounter : tmpstr = "Cumulated Counter %"
                    Case RankingFunctionsEnum.CumulatedValue : tmpstr = "Cumulated Value"
                    Case RankingFunctionsEnum.CumulatedVertical : tmpstr = "Cumulated Vertical %"
                    Case RankingFunctionsEnum.Ranking80_95 : tmpstr = "80-95 Ranking"
                    Case RankingFunctionsEnum.Vertical : tmpstr = "Vertical %"
                End Select
                TxRow += " " + ap2 + tmpstr + ap2

            End If

            ' A factor of 1 or 0 writes nothing, so reading back leaves the default Factor 1 that
            ' GetCoreLayout sets; a factor of 1000 writes DivideBy 1000;.
            If (OrderedBlocks(Pi).Factor <> 1) And (OrderedBlocks(Pi).Factor <> 0) Then
                TxRow += " DivideBy " + OrderedBlocks(Pi).Factor.ToString + sep
            End If

            If Not String.IsNullOrEmpty(OrderedBlocks(Pi).Heading) Then
                ' The heading is opened with ap1 and closed with ap2, both the double-quote
                ' character, so GetCoreLayoutBlock finds it with ParseText after " heading ".
                TxRow += " Heading " + ap1 + OrderedBlocks(Pi).Heading + ap2 + sep
            End If

            ' DecDigits is tested as a Boolean, so only a non-zero count is written and dec 0
            ' never appears in the output.
            If OrderedBlocks(Pi).DecDigits Then
                TxRow += " dec " + OrderedBlocks(Pi).DecDigits.ToString + sep
            End If

            ' Any alert type other than None writes Red Green, and the numeric values 2 to 6 also
            ' add blocks, which GetCoreLayoutBlock reads as PositiveNegativeByBlocks.
            If OrderedBlocks(Pi).AlertType <> AlertTypeEnum.None Then
                TxRow += " Red Green"
                Select Case OrderedBlocks(Pi).AlertType
                    Case 5, 2, 3, 6, 4
                        TxRow += " blocks"
                End Select
            End If

            If OrderedBlocks(Pi).Hidden Then TxRow += " HiddenBlock" + sep
            ' NoRowTotals is written when RowTotal is False, matching the NOROWTOTALS test in
            ' GetCoreLayoutBlock.
            If Not OrderedBlocks(Pi).RowTotal Then TxRow += " NoRowTotals" + sep

            Select Case OrderedBlocks(Pi).TotalMode
                Case TotalModeEnum.NoTotals : TxRow += " NoTotals" + sep
                Case TotalModeEnum.Recalc : TxRow += " Recalc" + sep
            End Select

            ' Only the layout's SortBlock, compared by reference, gets the Sort option, and
            ' KeepTop is written only when it is positive.
            If CoreLay.SortBlock Is OrderedBlocks(Pi) Then

                If CoreLay.Sort.SortDirection = AscDesc.Ascending Then
                    TxRow += " Sort Ascending"
                Else
                    TxRow += " Sort"
                End If

                If CoreLay.Sort.KeepTop > 0 Then
                    TxRow += " KeepTop " + CoreLay.Sort.KeepTop.ToString + sep
                Else
                    TxRow += sep
                End If

            End If

            ' ShowZeros appears only when HideZeros is False, and GetCoreLayoutBlock reads it back
            ' as HideZeros False.
            If Not OrderedBlocks(Pi).HideZeros Then
                TxRow += " ShowZeros" + sep
            End If

            ' A RuleIdx of 0 writes nothing.
            If OrderedBlocks(Pi).RuleIdx > 0 Then
                TxRow += " Rule " + ap2 + DD.RulesList(OrderedBlocks(Pi).RuleIdx).ToString + ap2 + sep
            End If

            ' Each Refer entry is written as "Extended":code, with the code quoted for cached
            ' entities when IsMyComputer is False and as {idx} otherwise.
            If OrderedBlocks(Pi).ReferAIsSet Or OrderedBlocks(Pi).ReferBIsSet Or OrderedBlocks(Pi).ReferCIsSet Then
                TxRow += " ReferTo["

                If OrderedBlocks(Pi).ReferAIsSet Then
                    ' Example: a non-cached ReferA of CUSTOMER with element 12 writes
                    ' "CUSTOMER":{12}; a cached one with IsMyComputer False writes "CUSTOMER":
                    ' "A1", with the code looked up through EntityElementsList.
                    TxRow += ap2 + OrderedBlocks(Pi).ReferA.Extended + ap2 + ":"
                    If Not IsMyComputer And OrderedBlocks(Pi).ReferA.Caching Then
                        Dim SearchElements As New List(Of Integer)
                        SearchElements.Add(OrderedBlocks(Pi).ReferElemAIdx)
                        Dim EntityList As New BoardClientLibrary.DataStructures.EntityElementsList(OrderedBlocks(Pi).ReferA, DbName, Nothing, BoardUtilities.SearchOption.Starting)
                        Dim RefCode As String = EntityList.GetElementCodes(SearchElements)(0)
                        TxRow += " " + ap2 + RefCode + ap2
                    Else
                        TxRow += "{" + OrderedBlocks(Pi).ReferElemAIdx.ToString + "}"
                    End If
                End If

                If OrderedBlocks(Pi).ReferBIsSet Then
                    TxRow += ap2 + OrderedBlocks(Pi).ReferB.Extended + ap2 + ":"
                    If Not IsMyComputer And OrderedBlocks(Pi).ReferB.Caching Then
                        Dim SearchElements As New List(Of Integer)
                        SearchElements.Add(OrderedBlocks(Pi).ReferElemBIdx)
                        Dim EntityList As New BoardClientLibrary.DataStructures.EntityElementsList(OrderedBlocks(Pi).ReferB, DbName, Nothing, BoardUtilities.SearchOption.Starting)
                        Dim RefCode As String = EntityList.GetElementCodes(SearchElements)(0)
                        TxRow += " " + ap2 + RefCode + ap2
                    Else
                        TxRow += "{" + OrderedBlocks(Pi).ReferElemBIdx.ToString + "}"
                    End If
                End If

                If OrderedBlocks(Pi).ReferCIsSet Then
                    TxRow += ap2 + OrderedBlocks(Pi).ReferC.Extended + ap2 + ":"
                    If Not IsMyComputer And OrderedBlocks(Pi).ReferC.Caching Then
                        Dim SearchElements As New List(Of Integer)
                        SearchElements.Add(OrderedBlocks(Pi).ReferElemCIdx)
                        Dim EntityList As New BoardClientLibrary.DataStructures.EntityElementsList(OrderedBlocks(Pi).ReferC, DbName, Nothing, BoardUtilities.SearchOption.Starting)
                        Dim RefCode As String = EntityList.GetElementCodes(SearchElements)(0)
                        TxRow += " " + ap2 + RefCode + ap2
                    Else
                        TxRow += "{" + OrderedBlocks(Pi).ReferElemCIdx.ToString + "}"
                    End If
                End If
                TxRow += "]"

            End If

            ' Each TotalBy entity is written quoted with a trailing space, and RTrim drops the
            ' last space before the bracket: TotalBy["CUSTOMER" "REGION"].
            If OrderedBlocks(Pi).TotalBy.Count > 0 Then
                TxRow += " TotalBy["
                For Each AEntity In OrderedBlocks(Pi).TotalBy
                    TxRow += ap2 + AEntity.Extended + ap2 + " "
                Next
                TxRow = RTrim(TxRow) + "]"
            End If

            ' DetailBy is written only for a positive index, as the single quoted entity that
            ' GetCoreLayoutBlock extracts between the brackets.
            If OrderedBlocks(Pi).DetailByIdx > 0 Then
                TxRow += " DetailBy[" + ap2 + OrderedBlocks(Pi).DetailBy.Extended + ap2 + "];"
            End If

            ' When either filter is enabled, every Show line gets a Filter(...) part, but bounds
            ' are written only on the line of the block that owns them. Other lines get Filter()
            ' or Filter(and;), from which GetCoreLayoutBlock reads no range.
            If CoreLay.IsFilterAEnabled Or CoreLay.IsFilterBEnabled Then

                TxRow += " Filter("
                If CoreLay.IsFilterAEnabled And CoreLay.IsFilterBEnabled Then
                    If CoreLay.FiltersAndOr = AndOr.Or Then
                        TxRow += "or;"
                    Else
                        TxRow += "and;"
                    End If
                End If

                If (CoreLay.IsFilterAEnabled) Then
                    If CoreLay.FilterABlock Is OrderedBlocks(Pi) Then
                        ' Example: FilterA with MinValue 10 and MaxValue 50 writes >10;<50, and
                        ' with only MinValue it writes >10.
                        If (Not IsNothing(CoreLay.FilterA.MinValue)) And (Not IsNothing(CoreLay.FilterA.MaxValue)) Then
                            TxRow += ">" + CoreLay.FilterA.MinValue.ToString + ";<" + CoreLay.FilterA.MaxValue.ToString
                        ElseIf (Not IsNothing(CoreLay.FilterA.MinValue)) Then
                            TxRow += ">" + CoreLay.FilterA.MinValue.ToString
                        ElseIf (Not IsNothing(CoreLay.FilterA.MaxValue)) Then
                            TxRow += "<" + CoreLay.FilterA.MaxValue.ToString
                        End If
                    End If
                End If

                If (CoreLay.IsFilterBEnabled) Then
                    If CoreLay.FilterBBlock Is OrderedBlocks(Pi) Then
                        If (Not IsNothing(CoreLay.FilterB.MinValue)) And (Not IsNothing(CoreLay.FilterB.MaxValue)) Then
                            TxRow += ">" + CoreLay.FilterB.MinValue.ToString + ";<" + CoreLay.FilterB.MaxValue.ToString
                        ElseIf (Not IsNothing(CoreLay.FilterB.MinValue)) Then
                            TxRow += ">" + CoreLay.FilterB.MinValue.ToString
                        ElseIf (Not IsNothing(CoreLay.FilterB.MaxValue)) Then
                            TxRow += "<" + CoreLay.FilterB.MaxValue.ToString
                        End If
                    End If
                End If

                TxRow += ")"

            End If

            ' Every Show line ends with a semicolon here; the pass below strips it together with
            ' any others before the line break.
            TxRow += sep
            OutputScript.Add(TxRow)

        Next


        TxRow = "End Table"
        OutputScript.Add(TxRow)

        ' ret starts as Nothing, which VB string concatenation treats as an empty string.
        For Each TxRow In OutputScript
            ret += TxRow + vbCrLf
        Next

        ' Repeated until no double space remains, so every run of spaces becomes one space,
        ' including runs inside quoted names, headings and algorithm text; the tabs from ind are
        ' not touched.
        While InStr(ret, "  ") > 0
            ret = Replace(ret, "  ", " ")
        End While

        ' Also repeated, so several semicolons at the end of a line all go: "dec 2;;" followed by
        ' a line break loses one per pass and ends as "dec 2".
        While InStr(ret, ";" + vbCrLf) > 0
            ret = Replace(ret, ";" + vbCrLf, vbCrLf)
        End While

        Return ret

    End Function

    ''' <summary>
    ''' Replaces every case-insensitive occurrence of wAnte in wText with wPost; an empty wAnte
    ''' returns wText unchanged. Example: "x End Select y" with "END SELECT" and "END_SELECT" gives
    ''' "x END_SELECT y".
    ''' </summary>
    Private Function ReplaceIgnoringCase(ByVal wText As String, ByVal wAnte As String, ByRef wPost As String) As String
        Dim AnteLn As Short = Len(wAnte)
        Dim W_Cursor As Integer
        Dim W_Buffer As String
        Dim W_Text_Work As String

        ' wAnte is lowered after its length is taken, and each search runs on a lowered copy of
        ' the remaining text, so matching ignores case while the kept text keeps its case.
        wAnte = LCase$(wAnte)

        If AnteLn = 0 Then ReplaceIgnoringCase = wText : Exit Function

        W_Buffer = String.Empty
        W_Cursor = InStr(LCase$(wText), wAnte)

        ' Each pass moves the text before the match plus wPost into W_Buffer and drops the match
        ' from wText, so replacements are non-overlapping, go left to right, and wPost is never
        ' searched again.
        While W_Cursor > 0
            W_Text_Work = Microsoft.VisualBasic.Left$(wText, W_Cursor - 1)
            wText = Mid$(wText, W_Cursor + AnteLn)
            W_Buffer += W_Text_Work + wPost
            W_Cursor = InStr(LCase$(wText), wAnte)
        End While

        W_Buffer += wText

        Return W_Buffer
    End Function

    ''' <summary>
    ''' Trims every entry and compacts the non-empty ones to the front of TestArray, which is ByRef
    ''' and shrinks in place, so afterwards the caller's array holds the tokens in their original
    ''' case. The returned array has the same entries upper-cased at the same indexes. Example:
    ''' "Show ", "SALES", " dec 2" leaves TestArray as Show, SALES, dec 2 and returns SHOW, SALES,
    ''' DEC 2. Input that is all blank leaves both arrays empty, and on any exception, such as a
    ''' Nothing array, the function returns Nothing.
    ''' </summary>
    Private Function ArrayClean(ByRef TestArray() As String) As String()

        Dim i As Integer
        Dim Buffer() As String

        Try
            i = -1

            For AI = 0 To TestArray.Length - 1
                If Not String.IsNullOrEmpty(Trim(TestArray(AI))) Then
                    i += 1
                    ' i never passes AI, so writing to TestArray(i) only overwrites entries
                    ' already read.
                    TestArray(i) = Trim(TestArray(AI))
                End If
            Next
            'elimina tutte le caselle vuote dell'array originale
            ReDim Preserve TestArray(i)

            ReDim Buffer(i)

            For AI = 0 To i
                Buffer(AI) = TestArray(AI).ToUpper
            Next

            Return Buffer

        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Returns the number after the first case-insensitive HereOperator in HereString, or the
    ''' number at its start when HereOperator is empty. The text after the operator is trimmed and
    ''' cut at its first space, then Val reads its leading number. With operator " divideby", the
    ''' text DivideBy 1000; Heading "X" leaves "1000;" and returns 1000, and text without a leading
    ''' number gives 0. Callers check that the operator is present first.
    ''' </summary>
    Private Function ParseValue(ByVal HereOperator As String, ByVal HereString As String) As Single

        If String.IsNullOrEmpty(HereOperator) Then
            HereString = Trim(HereString)
        Else
            HereString = Trim(Mid(HereString, InStr(HereString.ToUpper, HereOperator.ToUpper) + Len(HereOperator)))
        End If

        If InStr(HereString, " ") > 0 Then HereString = Trim(Microsoft.VisualBasic.Left(HereString, InStr(HereString, " ")))

        Return Val(HereString)

    End Function

    ''' <summary>
    ''' Returns the text between the first two double quotes after the first case-insensitive
    ''' HereOperator, untrimmed: " heading " on Heading "Net Sales"; dec 2 gives Net Sales. The text
    ''' after the operator must contain two quote marks.
    ''' </summary>
    Private Function ParseText(ByVal HereOperator As String, ByVal HereString As String) As String

        If String.IsNullOrEmpty(HereOperator) Then
            HereString = Trim(HereString)
        Else
            HereString = Trim(Mid(HereString, InStr(HereString.ToUpper, HereOperator.ToUpper) + Len(HereOperator)))
        End If

        HereString = Mid(HereString, InStr(HereString, ap2) + 1)
        HereString = Microsoft.VisualBasic.Left(HereString, InStr(HereString, ap2) - 1)

        Return HereString

    End Function
    ''' <summary>
    ''' Returns the text between the first strFrom and the next strTo after HereOperator: with "
    ''' REFERTO", "[" and "]", ReferTo["A":{3}] gives "A":{3}. When the operator contains DETAILBY,
    ''' the result is cut further to its first quoted text, so DetailBy["REGION"] gives REGION.
    ''' strTo must follow strFrom.
    ''' </summary>
    Private Function ParseDelimiters(ByVal HereOperator As String, ByVal HereString As String, ByVal strFrom As String, ByVal strTo As String) As String

        If String.IsNullOrEmpty(HereOperator) Then
            HereString = Trim(HereString)
        Else
            HereString = Trim(Mid(HereString, InStr(HereString.ToUpper, HereOperator.ToUpper) + Len(HereOperator)))
        End If

        HereString = Mid(HereString, InStr(HereString, strFrom) + Len(strFrom))
        HereString = Microsoft.VisualBasic.Left(HereString, InStr(HereString, strTo) - 1)

        If InStr(HereOperator.ToUpper, "DETAILBY") > 0 Then
            HereString = Mid(HereString, InStr(HereString, ap2) + 1)
            HereString = Microsoft.VisualBasic.Left(HereString, InStr(HereString, ap2) - 1)
        End If

        Return HereString

    End Function

#End Region

#Region "Export Manager"

    ''' <summary>
    ''' Fills a new FpSpread sheet from the response's 1-based Values grid, putting response row r
    ''' and column c into sheet cell (r - 1, c - 1); the sheet size comes from the upper bounds of
    ''' Values and SpreadColAttributes. Row 1 and Group rows of data columns become centred
    ''' multi-line text. Column 1 holds the title and the row labels. All other cells become number,
    ''' date or text cells formatted by the block that owns the column. Columns are then sized per
    ''' block, and display options are applied from FPSparams.
    ''' </summary>
    Public Function CoreLayoutToSpread(ByVal Lay As CoreLayout, ByVal LayResponse As LayoutResponse, ByVal FPSparams As FPSpreadParams) As FarPoint.Win.Spread.FpSpread
        Dim Pi As Integer
        Dim PIout As Integer

        Dim Spw As FarPoint.Win.Spread.FpSpread
        Spw = New FarPoint.Win.Spread.FpSpread
        Dim sheet1 As New FarPoint.Win.Spread.SheetView
        Spw.Sheets.Add(sheet1)
        Spw.ActiveSheet.AutoCalculation = False


        ' Counts entities grouped by column; when there is more than one, row labels other than
        ' Group and Total rows get FPSparams.Indenting in front.
        Dim EntNumbers As Integer = 0
        For Each AL In Lay.Entities
            If AL.Group = EntityGroup.ByColumn Then EntNumbers += 1
        Next

        ' Layout is suspended while every cell is filled and resumed once at the end.
        Spw.SuspendLayout()
        With Spw.ActiveSheet

            ' UBound gives the last index, so with SpreadColAttributes indexed 0 to 5 the sheet
            ' gets 5 columns and entry 0 is never read; RowCount uses the first dimension of
            ' Values the same way.
            .ColumnCount = UBound(LayResponse.SpreadColAttributes)
            .RowCount = UBound(LayResponse.Values, 1)

            For Pi = 1 To .RowCount
                .Rows(Pi - 1).VerticalAlignment = CellVerticalAlignment.Center
                For PIout = 1 To .ColumnCount

                    Dim HereBlockPosition As Integer = LayResponse.SpreadColAttributes(PIout).BlockPosition
                    ' BlockPosition is 1-based while layout positions start at 0, hence the - 1.
                    Dim Blk As Block = Lay.GetBlockByPos(HereBlockPosition - 1)

                    ' Data cells: any column after the labels on any row after the title, except
                    ' Group rows, which fall to the last branch.
                    If Pi > 1 And PIout > 1 And (LayResponse.SpreadRowAttributes(Pi).LTVGtype <> LTVGenum.Group) Then


                        'SE PIOUT (Colonna) > 1 (Quindi NO Etichetta riga)
                        'Visto che lo scopo di Pi è scansionare le righe, con senso di lettura da Y = 1 a Y = RowCount
                        'Se LTVG diverso da GROUP (Quindi o LINEA o TESTO o VUOTO ) 
                        'Allora "dentro" il test IsNumeric siamo su riga NON GROUP

                        If IsNumeric(LayResponse.Values(Pi, PIout)) Then
                            If IsNothing(LayResponse.Values(Pi, PIout)) Then LayResponse.Values(Pi, PIout) = 0

                            Select Case Blk.AlertType
                                Case AlertTypeEnum.PositiveNegative
                            End Select

                            ' Each numeric cell gets its own NumberCellType with the decimal
                            ' places of its column's block and bounds of plus or minus
                            ' 99999999999999.
                            Dim NumberCell As New NumberCellType

                            NumberCell.DecimalPlaces = Blk.DecDigits
                            NumberCell.MaximumValue = 99999999999999.0
                            NumberCell.MinimumValue = -99999999999999.0

                            'Skip riga Group
                            .Cells(Pi - 1, PIout - 1).CellType = NumberCell
                            'per numeri
                            .SetText(Pi - 1, PIout - 1, LayResponse.Values(Pi, PIout))

                        Else

                            'SE NON E' NUMERICO
                            Dim Is_Date As Boolean = False
                            Try
                                ' A Date value is centred and written as a short date. A string
                                ' that IsDate accepts fails the DirectCast, which the Catch turns
                                ' into Is_Date False, so such a value is written as text below
                                ' with its alignment set again.
                                If Not IsNothing(LayResponse.Values(Pi, PIout)) AndAlso IsDate(LayResponse.Values(Pi, PIout)) Then
                                    .Cells(Pi - 1, PIout - 1).HorizontalAlignment = CellHorizontalAlignment.Center
                                    .SetText(Pi - 1, PIout - 1, DirectCast(LayResponse.Values(Pi, PIout), Date).ToShortDateString)
                                    Is_Date = True
                                End If
                            Catch ex As Exception
                                Is_Date = False
                            End Try

                            If Not Is_Date Then
                                If IsNothing(LayResponse.Values(Pi, PIout)) Then LayResponse.Values(Pi, PIout) = String.Empty

                                ' BoardIntervalTime values are centred, and all other text is
                                ' left-aligned.
                                If TypeOf LayResponse.Values(Pi, PIout) Is BoardUtilities.BoardIntervalTime Then
                                    .Cells(Pi - 1, PIout - 1).HorizontalAlignment = CellHorizontalAlignment.Center
                                Else
                                    .Cells(Pi - 1, PIout - 1).HorizontalAlignment = CellHorizontalAlignment.Left
                                End If
                                ' PDF output puts a space before text cells and row labels.
                                If FPSparams.OutputType = FPSpreadParams.OutputTypeEnum.AsPDF Then

                                    .SetText(Pi - 1, PIout - 1, " " & LayResponse.Values(Pi, PIout).ToString)
                                Else
                                    .SetText(Pi - 1, PIout - 1, LayResponse.Values(Pi, PIout).ToString)
                                End If
                            End If

                        End If

                    ElseIf PIout = 1 And Pi = 1 Then

                        'SE QUA PIOUT UGUALE A 1 ( IL PRIMO TITLE COME PRIMA CELLA) E PI UGUALE A 1 (PER IL TITLE ).
                        .Cells(Pi - 1, PIout - 1).HorizontalAlignment = CellHorizontalAlignment.Center
                        ' Cell (1, 1) holds the title, centred and trimmed.
                        .SetText(Pi - 1, PIout - 1, Trim(LayResponse.Values(Pi, PIout)))

                    ElseIf PIout = 1 Then

                        ' PER PIOUT UGUALE A 1, CON LE LABEL DELLE RIGHE.
                        .Cells(Pi - 1, PIout - 1).HorizontalAlignment = CellHorizontalAlignment.Left

                        ' The space for PDF is stored back into LayResponse.Values, so the
                        ' caller's response is changed.
                        If FPSparams.OutputType = FPSpreadParams.OutputTypeEnum.AsPDF Then LayResponse.Values(Pi, PIout) = " " + LayResponse.Values(Pi, PIout)

                        If EntNumbers > 1 And (LayResponse.SpreadRowAttributes(Pi).LTVGtype <> LTVGenum.Group) And (LayResponse.SpreadRowAttributes(Pi).LTVGtype <> LTVGenum.Total) Then

                            .SetText(Pi - 1, PIout - 1, FPSparams.Indenting & RTrim(LayResponse.Values(Pi, PIout)))

                        Else

                            .SetText(Pi - 1, PIout - 1, RTrim(LayResponse.Values(Pi, PIout)))

                        End If

                    Else

                        'PIout DIVERSO DA 1 QUINDI DOPO LA PRIMA COLONNA
                        'ED SE QUA PI E' DIVERSO DA 1 ( APPLICATA A TUTTE LE ALTRE RIGHE )
                        Dim TextCell = New TextCellType
                        ' Header-row and Group-row cells get a multi-line text cell, so captions
                        ' with line breaks keep them when the row height is set below.
                        TextCell.Multiline = True
                        .Cells(Pi - 1, PIout - 1).CellType = TextCell
                        .Cells(Pi - 1, PIout - 1).HorizontalAlignment = CellHorizontalAlignment.Center
                        .SetText(Pi - 1, PIout - 1, Trim(LayResponse.Values(Pi, PIout)))

                    End If
                Next

                ' Each row is resized to its preferred height once all its cells are set.
                .Rows(Pi - 1).Height = .Rows(Pi - 1).GetPreferredHeight
            Next

            ' HiBL is indexed by block position and holds the widest preferred width among that
            ' block's columns; its upper bound Blocks.Count covers the 1-based positions.
            Dim HiBL() As Integer
            ReDim HiBL(Lay.Blocks.Count)
            For Pi = 1 To .ColumnCount
                Dim HereBlockPosition As Integer = LayResponse.SpreadColAttributes(Pi).BlockPosition
                HiBL(HereBlockPosition) = Math.Max(HiBL(HereBlockPosition), .Columns(Pi - 1).GetPreferredWidth)
            Next

            ' Every column of a block gets that block's width: preferred widths 40 and 65 give
            ' both columns 80 (65 + 15), or 97.5 for HTML (65 × 1.5).
            For Pi = 1 To .ColumnCount
                Dim HereBlockPosition As Integer = LayResponse.SpreadColAttributes(Pi).BlockPosition
                Select Case FPSparams.OutputType
                    Case FPSpreadParams.OutputTypeEnum.AsHTML
                        .Columns(Pi - 1).Width = HiBL(HereBlockPosition) * 1.5
                    Case Else
                        .Columns(Pi - 1).Width = HiBL(HereBlockPosition) + 15
                End Select
            Next

            ' The title row is made 30 percent taller than its preferred height.
            .Rows(0).Height = .Rows(0).GetPreferredHeight * 1.3


            ' Headers, zero display and grid lines all follow FPSparams.
            .RowHeaderVisible = FPSparams.ShowHeaders
            .ColumnHeaderVisible = FPSparams.ShowHeaders
            .DisplayZero = FPSparams.ShowZeros
            ' A GridLine of type None is assigned to hide whichever grid direction FPSparams turns
            ' off.
            Dim newline As New GridLine(GridLineType.None)

            If Not FPSparams.ShowHorizontalGrid Then .HorizontalGridLine = newline
            If Not FPSparams.ShowVerticalGrid Then .VerticalGridLine = newline
        End With

        Spw.ResumeLayout()
        CoreLayoutToSpread = Spw
    End Function

    ''' <summary>
    ''' Writes the sheet to a PDF by printing it with PrintToPdf set, after deleting any existing
    ''' file of that name. Exceptions are not caught here; PrintFile turns them into False.
    ''' </summary>
    Private Function SpreadToPDFfile(ByVal oSSS As FarPoint.Win.Spread.FpSpread, ByVal FileName As String) As Boolean
        Dim ROpi As New PrintInfo

        ROpi.PrintToPdf = True
        ROpi.PdfFileName = FileName
        If File.Exists(FileName) Then File.Delete(FileName)

        oSSS.ActiveSheet.PrintInfo = ROpi
        oSSS.PrintSheet(oSSS.ActiveSheet)

        ' DoEvents lets pending window messages be processed after the output is written, as in
        ' each export helper.
        Application.DoEvents()

        Return True
    End Function
    ''' <summary>
    ''' Saves the spread as an Excel file without row or column headers, deleting any existing file
    ''' first.
    ''' </summary>
    Private Function SpreadToXLSfile(ByVal oSSS As FarPoint.Win.Spread.FpSpread, ByVal FileName As String) As Boolean
        If File.Exists(FileName) Then File.Delete(FileName)
        oSSS.SaveExcel(FileName, Model.IncludeHeaders.None)
        Application.DoEvents()
        Return True
    End Function
    ''' <summary>
    ''' Saves only the first sheet, the one CoreLayoutToSpread fills, as HTML.
    ''' </summary>
    Private Function SpreadToHTMLfile(ByVal oSSS As FarPoint.Win.Spread.FpSpread, ByVal FileName As String) As Boolean
        If File.Exists(FileName) Then File.Delete(FileName)
        oSSS.Sheets(0).SaveHtml(FileName)
        Application.DoEvents()
        Return True
    End Function
    ''' <summary>
    ''' Saves the first sheet as XML, replacing any existing file.
    ''' </summary>
    Private Function SpreadToXMLfile(ByVal oSSS As FarPoint.Win.Spread.FpSpread, ByVal FileName As String) As Boolean
        If File.Exists(FileName) Then File.Delete(FileName)
        oSSS.Sheets(0).SaveXml(FileName)
        Application.DoEvents()
        Return True
    End Function

    ''' <summary>
    ''' Builds the sheet with CoreLayoutToSpread and writes it to FPSparams.FileName in the format
    ''' of FPSparams.OutputType; the Using block disposes the spread afterwards. It returns False
    ''' when any step throws, and also when OutputType is none of the four handled formats, since
    ''' the function then ends without a Return.
    ''' </summary>
    Public Function PrintFile(ByVal CoreLay As CoreLayout, ByVal LayResponse As LayoutResponse, ByVal FPSparams As FPSpreadParams) As Boolean
        Try
            Using Spw As FarPoint.Win.Spread.FpSpread = CoreLayoutToSpread(CoreLay, LayResponse, FPSparams)
                Select Case FPSparams.OutputType
                    Case FPSpreadParams.OutputTypeEnum.AsPDF : Return SpreadToPDFfile(Spw, FPSparams.FileName)
                    Case FPSpreadParams.OutputTypeEnum.AsHTML : Return SpreadToHTMLfile(Spw, FPSparams.FileName)
                    Case FPSpreadParams.OutputTypeEnum.AsXLS : Return SpreadToXLSfile(Spw, FPSparams.FileName)
                    Case FPSpreadParams.OutputTypeEnum.AsXML : Return SpreadToXMLfile(Spw, FPSparams.FileName)
                End Select
            End Using

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the sheet and saves it in Excel format into a new MemoryStream that goes back to the
    ''' caller, who owns it; the spread is disposed when the Using block ends, and exceptions are
    ''' not caught.
    ''' </summary>
    Public Function ExportWeb(ByVal CoreLay As CoreLayout, ByVal LayResponse As LayoutResponse, ByVal FPSparams As FPSpreadParams) As System.IO.MemoryStream
        Using Spw As FarPoint.Win.Spread.FpSpread = CoreLayoutToSpread(CoreLay, LayResponse, FPSparams)
            Dim ms As New System.IO.MemoryStream
            Spw.SaveExcel(ms, CType(4096, FarPoint.Excel.ExcelSaveFlags))
            Application.DoEvents()
            Return ms
        End Using
    End Function
#End Region

End Module
