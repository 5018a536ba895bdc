' Does the host's part (Advance Steel's): reads a model file, makes the beams, a joint and the rule,
' and calls the rule as the host does, printing the property sheet and what the joint receives.
'   Example.exe MODEL [Key=Value ...]
' MODEL has a line per beam: beam NAME CLASS SECTION DSTVTYPE WIDTH HEIGHT SX SY SZ EX EY EZ
' and a line per pick: pick [NAME ...]
Imports System.Globalization
Imports System.IO
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling

Module Program

    ''' <summary>
    ''' Returns 0 after printing the sheet and the created objects, 1 when the rule's Query throws,
    ''' and 2 when a Key=Value argument names an item that the rule did not save. args(0) must be
    ''' the model file.
    ''' </summary>
    Function Main(args() As String) As Integer
        ' Beams are kept by name for the pick lines and by object so that printed connections can
        ' be named; names also gets the created objects under their transfer ids later.
        Dim beams As New Dictionary(Of String, FilerObject)
        Dim names As New Dictionary(Of FilerObject, String)
        Dim picks As New List(Of FilerObject())
        For Each line As String In File.ReadAllLines(args(0))
            ' Dropping empty entries makes a run of blanks one separator, and a blank line gives
            ' no fields.
            Dim fields() As String = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If fields.Length = 0 Then Continue For
            If fields(0) = "beam" Then
                ' The numbers start at the sixth field, after beam NAME CLASS SECTION DSTVTYPE.
                ' n(0) and n(1) are width and height, n(2..4) the start and n(5..7) the end.
                ' Invariant parsing keeps the dot as the decimal sign in every locale.
                Dim n() As Double = fields.Skip(5).Select(Function(v) Double.Parse(v, CultureInfo.InvariantCulture)).ToArray()
                Dim beam As New StraightBeam(fields(2), fields(3), CInt(fields(4)), n(0), n(1), New Point3d(n(2), n(3), n(4)), New Point3d(n(5), n(6), n(7)))
                beam.WriteToDb()
                ' A repeated name points the lookup at the newer beam, but the older one stays in
                ' the database and in names.
                beams(fields(1)) = beam
                names(beam) = fields(1)
            ElseIf fields(0) = "pick" Then
                ' Each pick line answers one SelectObjects prompt, in file order. A name that no
                ' earlier beam line gave throws KeyNotFoundException, and a bare pick line selects
                ' nothing.
                picks.Add(fields.Skip(1).Select(Function(name) beams(name)).ToArray())
            End If
        Next

        Dim joint As New Joint()
        joint.WriteToDb()
        ' The joint is written first so that its id is set before the rule receives it.
        Dim rule As New ANZPurlinAcc.ANZPurlinAcc() With {.JointId = joint.GetObjectId()}
        Try
            rule.Query(New PickUI(picks.ToArray()))
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 1
        End Try

        ' The property sheet's way: the items are saved, changed and loaded back.
        Dim filer As New Filer()
        ' Saving first fills filer.Items, so a command-line key is accepted only if the rule
        ' writes an item of that name.
        rule.Save(filer)
        For Each setting As String In args.Skip(1)
            ' The value goes in as a string, whatever type was saved. A value containing '=' is
            ' cut at its second '=', and a setting with no '=' throws at keyValue(1).
            Dim keyValue() As String = setting.Split("="c)
            If Not filer.Items.ContainsKey(keyValue(0)) Then
                Console.WriteLine("No such property: " & keyValue(0))
                Return 2
            End If
            filer.Items(keyValue(0)) = keyValue(1)
        Next
        rule.Load(filer)

        Dim sheet As New RuleUIBuilder()
        rule.GetRulePages(sheet)
        ' Saving again after Load and GetRulePages prints the rule's current values rather than
        ' the raw command-line strings.
        rule.Save(filer)
        Console.WriteLine(AstCrtlDb.Instance.readUPS_PRP(sheet.SheetPromptId))
        ' BuildRulePage fills Pages and PageTitleIds in step, so one index reads both.
        For page As Integer = 0 To sheet.Pages.Count - 1
            Console.WriteLine("  " & AstCrtlDb.Instance.readUPS_PRP(sheet.PageTitleIds(page)))
            For Each control As RuleControl In sheet.Pages(page)
                Console.WriteLine("    {0}: {1}", control.Label, String.Join(", ", control.Keys.Select(Function(key) key & " = " & Convert.ToString(filer.Items(key), CultureInfo.InvariantCulture))))
            Next
        Next

        rule.CreateObjects()
        For Each info As CreatedObjectInformation In joint.CreatedObjects
            Dim created As FilerObject = info.CreatedObject
            ' Naming created objects lets a later bolt group print what it connects. An object
            ' that is connected before its own entry has been reached is not yet in names, and
            ' looking it up throws.
            names(created) = info.JointTransferId
            Console.Write("{0}: {1}, role {2}", info.JointTransferId, created.GetType().Name, created.Role)
            If TypeOf created Is SpecialPart Then
                Dim part As SpecialPart = DirectCast(created, SpecialPart)
                Dim origin As New Point3d, xAxis As New Vector3d, yAxis As New Vector3d, zAxis As New Vector3d
                ' GetCoordSystem fills the four objects passed in, so they must exist beforehand.
                part.Placement.GetCoordSystem(origin, xAxis, yAxis, zAxis)
                Dim block As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = New Autodesk.AutoCAD.DatabaseServices.ObjectId(part.BlockId.AsOldId).GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                Console.WriteLine(", item {0}, block {1}, origin {2}, x {3}, y {4}, z {5}", part.ItemNumber, block.Name, origin, xAxis, yAxis, zAxis)
            ElseIf TypeOf created Is InfinitMidScrewBoltPattern Then
                Dim bolts As InfinitMidScrewBoltPattern = DirectCast(created, InfinitMidScrewBoltPattern)
                ' The bolt count is Nx times Ny. Only the hole definition under key 0 is printed,
                ' and a group without one throws.
                Console.WriteLine(", {0} bolts {1} apart, diameter {2}, slot {3}, at {4}, x {5}, y {6}, connects {7}", bolts.Nx * bolts.Ny, bolts.Dy, bolts.ScrewDiameter, bolts.HoleDefinitions(0).SlotLength, bolts.Origin, bolts.XAxis, bolts.YAxis, String.Join(" + ", bolts.ConnectedObjects.Select(Function(o) names(o))))
            ElseIf TypeOf created Is BeamShortening Then
                Dim shortening As BeamShortening = DirectCast(created, BeamShortening)
                Console.WriteLine(", at {0}, direction {1}, end {2}", shortening.Point, shortening.Direction, shortening.BeamEnd)
            Else
                Console.WriteLine()
            End If
        Next
        Return 0
    End Function

End Module
