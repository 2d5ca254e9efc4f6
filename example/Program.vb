''' <summary>
''' A caller's part: a small data dictionary and its elements, a script read into a layout and
''' its selections and written back, and a computed layout exported into the folder named on the
''' command line (out where none is given).
''' </summary>
Module Program
    ''' <summary>
    ''' Entity Idx is Count + 1, so Customer, Product and Month get 1, 2 and 3 in that order. The
    ''' same number is the dictionary key that GetEntity looks up later. Each entity gets elements 1
    ''' and 2 in database Shop, with codes made of its first letter and the number: Customer gives
    ''' C1 "Customer 1" and C2 "Customer 2".
    ''' </summary>
    Sub Main(ByVal Args As String())
        Const Db As String = "Shop"
        Dim Folder As String = If(Args.Length > 0, Args(0), "out")
        Directory.CreateDirectory(Folder)

        Dim DD As New DataDictionary
        For Each Name In {"Customer", "Product", "Month"}
            Dim AEntity As New Entity With {.Idx = DD.Entities.Count + 1, .Extended = Name, .Description = Name, .Caching = True}
            DD.Entities.Add(AEntity.Idx, AEntity)
            For Ei = 1 To 2
                DataServer.AddElement(Db, AEntity.Idx, New Element With {.Idx = Ei, .Code = Left(Name, 1) & Ei, .Description = Name & " " & Ei})
            Next
        Next
        DD.Cubes.Add(New Cube With {.Name = "REVENUE", .Extended = "Revenue"})
        DD.RulesList.Add(1, "Gross Margin")

        ' The Select names one Customer element by its code (C1) and one by its description
        ' (Customer 2). EntityElementsList.GetElementByCodeOrDescription matches either way,
        ' ignoring case.
        Dim Script As String = "Database ""Shop""|Select|""Customer"" ""C1"" ""Customer 2""|End Select|Table ""Revenue by customer""|" &
            "ByRow ""Customer""|ByColumn ""Month""|Show ""Revenue"" dec 2 Heading ""Revenue"" Rule ""Gross Margin""|Show ""Vertical %""|End Table"
        Dim Lay As CoreLayout = GetCoreLayout(DD, Script)
        Console.WriteLine("Layout """ & Lay.Title & """ on " & Lay.DatabaseName & ", " & Lay.Blocks.Count & " blocks:")
        For Each Blk In Lay.Blocks.Values
            Console.WriteLine("  " & Blk.Position & " " & Blk.GetType.Name & " heading """ & Blk.Heading & """ dec " & Blk.DecDigits)
        Next
        Dim Filters As New ClientFilters
        ' Selections are keyed by database name, so the key must be the same Db the script names.
        Filters.Selections.Add(Db, GetClientFilter(Db, DD, Script))
        For Each US In Filters.Selections(Db)
            Console.WriteLine("Selection of " & DD.GetEntity(US.EntityIdx).Description & ": " & String.Join(", ", US.ElementsList.Select(Function(E) E.ElementIdx)))
        Next
        Console.WriteLine()
        Console.Write(GetScript(Db, DD, Lay, Filters))
        Console.WriteLine()

        ' New Object(3, 3) has bounds 0 to 3 in each dimension. Row 0 and column 0 stay Nothing
        ' because LayoutResponse arrays are 1-based: row 1 holds the headings and column 1 the
        ' customer labels.
        Dim Values As Object(,) = New Object(3, 3) {}
        Values(1, 1) = "Customer" : Values(1, 2) = "Revenue" : Values(1, 3) = "Vertical %"
        Values(2, 1) = "Customer 1" : Values(2, 2) = 1520.25 : Values(2, 3) = 60.3
        Values(3, 1) = "Customer 2" : Values(3, 2) = 1000.5 : Values(3, 3) = 39.7
        ' Column attribute 1 is the label column (BlockPosition 0). Columns 2 and 3 carry the
        ' 1-based positions of the two Show blocks, so Revenue maps to 1 and Vertical % to 2.
        Dim Response As New LayoutResponse With {
            .Values = Values,
            .SpreadColAttributes = {Nothing, New SpreadColAttribute, New SpreadColAttribute With {.BlockPosition = 1}, New SpreadColAttribute With {.BlockPosition = 2}},
            .SpreadRowAttributes = {Nothing, New SpreadRowAttribute, New SpreadRowAttribute, New SpreadRowAttribute}}
        ' A PDF pads the labels in Values, so it comes last.
        For Each Output In {FPSpreadParams.OutputTypeEnum.AsHTML, FPSpreadParams.OutputTypeEnum.AsXLS, FPSpreadParams.OutputTypeEnum.AsXML, FPSpreadParams.OutputTypeEnum.AsPDF}
            ' Mid from character 3 drops the As prefix of the enum name, so AsHTML gives
            ' layout.html, and likewise .xls, .xml and .pdf.
            Dim FileName As String = Path.Combine(Folder, "layout." & Mid(Output.ToString, 3).ToLower)
            Dim Params As New FPSpreadParams With {.OutputType = Output, .FileName = FileName, .ShowHorizontalGrid = True, .ShowVerticalGrid = True}
            If PrintFile(Lay, Response, Params) Then
                Console.WriteLine(FileName & ": " & New FileInfo(FileName).Length & " bytes")
            Else
                Console.WriteLine(FileName & ": False")
            End If
        Next
        ' ToArray copies the whole buffer whatever the stream's Position, so the bytes saved do
        ' not depend on where ExportWeb left it.
        Dim Web As MemoryStream = ExportWeb(Lay, Response, New FPSpreadParams With {.OutputType = FPSpreadParams.OutputTypeEnum.AsXLS})
        File.WriteAllBytes(Path.Combine(Folder, "web.xls"), Web.ToArray)
        Console.WriteLine("ExportWeb: " & Web.Length & " bytes, saved as " & Path.Combine(Folder, "web.xls"))
    End Sub
End Module
