Imports System.IO
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling
Imports Xunit

''' <summary>
''' The rule as the host calls it, on a beam along X and a purlin square to it whose start is at the
''' beam's face (y = 85.5).
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' The main beam lies along X from 0 to 6000. With width 171, its face is at y = 171 / 2 =
    ''' 85.5, which is where the purlin starts.
    ''' </summary>
    Private ReadOnly m_beam As StraightBeam = NewBeam("UB", "360UB50.7", 171, 356, New Point3d(0, 0, 0), New Point3d(6000, 0, 0))
    ''' <summary>
    ''' The purlin is square to the beam at x = 3000 and runs 6000 in +Y. Its width of 76 gives the
    ''' half width of 38 seen in the cleat positions below.
    ''' </summary>
    Private ReadOnly m_purlin As StraightBeam = NewBeam("C", "C20019", 76, 203, New Point3d(3000, 85.5, 0), New Point3d(3000, 6085.5, 0))
    Private ReadOnly m_joint As New Joint()
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets fresh beams, a fresh joint and
    ''' a fresh rule.
    ''' </summary>
    Private ReadOnly m_rule As New Global.ANZPurlinAcc.ANZPurlinAcc()

    Public Sub New()
        ' Shipped data is the default for each test. Tests that call UseTables point DataPath
        ' elsewhere after this constructor. The joint is written first because GetObjectId needs a
        ' stored object.
        Environment.SetEnvironmentVariable("DataPath", ShippedData)
        m_joint.WriteToDb()
        m_rule.JointId = m_joint.GetObjectId()
    End Sub

    Private Shared Function NewBeam(profileClass As String, section As String, width As Double, height As Double, startPoint As Point3d, endPoint As Point3d) As StraightBeam
        Dim beam As New StraightBeam(profileClass, section, 1, width, height, startPoint, endPoint)
        beam.WriteToDb()
        Return beam
    End Function

    ''' <summary>Runs Query on these picks and returns what it printed.</summary>
    Private Function Query(ParamArray picks()() As FilerObject) As String
        ' Query's console output is captured so tests can check which source of defaults it
        ' reports.
        Dim previous As TextWriter = Console.Out
        Dim printed As New StringWriter()
        Console.SetOut(printed)
        Try
            m_rule.Query(New PickUI(picks))
        Finally
            ' Restored in Finally so that the throwing tests do not leave Console.Out redirected
            ' to a dropped writer.
            Console.SetOut(previous)
        End Try
        Return printed.ToString()
    End Function

    ''' <summary>Picks the beam and the purlin, sets the properties as the sheet does, and creates.</summary>
    Private Function Create(ParamArray settings() As String) As List(Of CreatedObjectInformation)
        ' Query runs first so the joint holds the picks and the rule holds its defaults. Save then
        ' Load mimics the property sheet: each "Key=Value" overwrites one saved item as a string.
        Query({m_beam}, {m_purlin})
        Dim filer As New Filer()
        m_rule.Save(filer)
        For Each setting In settings
            Dim keyValue() As String = setting.Split("="c)
            filer.Items(keyValue(0)) = keyValue(1)
        Next
        m_rule.Load(filer)
        m_rule.CreateObjects()
        ' The tests index this list by creation order, which is checked through JointTransferId.
        Return m_joint.CreatedObjects
    End Function

    ''' <summary>
    ''' Every row shares the same settings from AccIndex onward. Only Key, the match columns and
    ''' EdgeDistance vary, and BoltType and BoltSetName embed the key so the chosen row is visible.
    ''' </summary>
    Private Shared Function DefaultsRow(key As Integer, mainBeam As String, secondaryBeam As String, subType As Integer, comment As String, edgeDistance As Double) As Object()
        Return {key, mainBeam, secondaryBeam, subType, comment, 2, 1, 1, 1, edgeDistance, "Type" & key, "Set" & key, "8.8", 16.0, 3.0, 1}
    End Function

    ''' <summary>
    ''' The column names follow the order of the values in DefaultsRow, and the first row fixes each
    ''' column's type.
    ''' </summary>
    Private Shared Function DefaultsTable(ParamArray rows()() As Object) As DataTable
        Return NewTable("RULE_ANZPurlinACC", {"Key", "MainBeam", "SecondaryBeam", "SubType", "Comment", "AccIndex", "FlipConnection", "ConWithCP", "UseFirstHole",
                        "EdgeDistance", "BoltType", "BoltSetName", "BoltGrade", "BoltDiameter", "BoltTol", "UseAlternativeSpacing"}, rows)
    End Function

    ''' <summary>
    ''' Only the origin of the placement's coordinate system is kept. The three axis vectors are
    ''' discarded.
    ''' </summary>
    Private Shared Function Origin(part As SpecialPart) As Point3d
        Dim placed As New Point3d
        part.Placement.GetCoordSystem(placed, New Vector3d, New Vector3d, New Vector3d)
        Return placed
    End Function

    ''' <summary>
    ''' Rounding to 6 decimals absorbs floating-point error from the placement transforms.
    ''' </summary>
    Private Shared Sub AssertAt(x As Double, y As Double, z As Double, actual As Point3d)
        Assert.Equal({x, y, z}, {Math.Round(actual.x, 6), Math.Round(actual.y, 6), Math.Round(actual.z, 6)})
    End Sub

    ''' <summary>
    ''' The block id is converted through its old id to an AutoCAD ObjectId, so the block table
    ''' record's name can be read.
    ''' </summary>
    Private Shared Function BlockName(part As SpecialPart) As String
        Dim id As New Autodesk.AutoCAD.DatabaseServices.ObjectId(part.BlockId.AsOldId)
        Return DirectCast(id.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockTableRecord).Name
    End Function

    <Fact>
    Public Sub QueryStoresThePicksOnTheJointInPickOrder()
        Query({m_beam}, {m_purlin})

        Assert.Equal(New FilerObject() {m_beam, m_purlin}, m_joint.InputObjects)
    End Sub

    <Fact>
    Public Sub QueryStopsOnAnEmptyPickOrTwoObjects()
        Dim beam As FilerObject() = {m_beam}, purlin As FilerObject() = {m_purlin}, both As FilerObject() = {m_beam, m_purlin}, none As FilerObject() = {}
        ' Each pick must hold exactly one object. An empty pick or a two-object pick, in either
        ' position, stops with the same message.
        For Each picks In {New FilerObject()() {none, purlin}, New FilerObject()() {both, purlin}, New FilerObject()() {beam, none}, New FilerObject()() {beam, both}}
            Dim stopped = Assert.Throws(Of InvalidOperationException)(Function() Query(picks))
            Assert.Equal("Select one straight beam at each pick.", stopped.Message)
        Next
        ' A stopped Query stores nothing on the joint.
        Assert.Empty(m_joint.InputObjects)
    End Sub

    <Fact>
    Public Sub QueryRefusesBeamsThatAreNotSquare()
        ' The end is shifted 500 in X, so the purlin's direction is no longer square to the beam's
        ' X axis.
        Dim skewed As StraightBeam = NewBeam("C", "C20019", 76, 203, New Point3d(3000, 85.5, 0), New Point3d(3500, 6085.5, 0))

        Dim stopped = Assert.Throws(Of InvalidOperationException)(Function() Query({m_beam}, {skewed}))
        Assert.Equal("The purlin is not perpendicular to the beam.", stopped.Message)
        Assert.Empty(m_joint.InputObjects)
    End Sub

    <Fact>
    Public Sub DefaultsComeFromTheFirstMatchingRowInKeyOrderForTheSubType()
        ' Keys 4 and 3 both match UB/C with subtype 0. Key order makes 3 win, even though 4 is
        ' listed first. Key 2 has the wrong subtype, key 1 the wrong main beam, and key 5 is the
        ' Default row.
        UseTables(DefaultsTable(DefaultsRow(4, "UB*", "C*", 0, "", 40), DefaultsRow(3, "UB*", "C*", 0, "", 30), DefaultsRow(2, "UB*", "C*", 1, "", 20),
                                DefaultsRow(1, "Z*", "C*", 0, "", 10), DefaultsRow(5, "", "", -1, "Default", 50)))

        Assert.Contains("the matching row", Query({m_beam}, {m_purlin}))
        Assert.Equal(30.0, m_rule.m_dEdgeDistance)
        Assert.Equal({"Type3", "Set3", "8.8"}, {m_rule.m_sBoltType, m_rule.m_sBoltSet, m_rule.m_sBoltGrade})
        Assert.Equal({2, 1, 1, 1, 1}, {m_rule.m_iAccTypeIndex, m_rule.m_iFlipConnector, m_rule.m_iConWithCP, m_rule.m_iUseFirstHole, m_rule.m_iUseAlternativeSpacing})
        Assert.Equal({16.0, 3.0}, {m_rule.m_dBoltDiam, m_rule.m_dBoltHoleTol})
    End Sub

    <Fact>
    Public Sub WithoutAMatchingRowTheDefaultRowIsTaken()
        ' No row matches: key 1 has main beam Z* and key 2 has subtype 1. The row commented
        ' "Default" (key 3) is used, giving an edge distance of 50.
        UseTables(DefaultsTable(DefaultsRow(1, "Z*", "C*", 0, "", 10), DefaultsRow(2, "UB*", "C*", 1, "", 20), DefaultsRow(3, "", "", -1, "Default", 50)))

        Assert.Contains("the Default row", Query({m_beam}, {m_purlin}))
        Assert.Equal(50.0, m_rule.m_dEdgeDistance)
        Assert.Equal("Type3", m_rule.m_sBoltType)
    End Sub

    <Fact>
    Public Sub WithoutTheTableTheFixedValuesAndTheHostBoltSettingsAreTaken()
        ' Without the table file, the edge distance is 35, the bolt diameter 12 and the tolerance
        ' 2. All switches are 0, apart from the accessory index of 1.
        UseTables()

        Assert.Contains("fixed defaults", Query({m_beam}, {m_purlin}))
        Assert.Equal({1, 0, 0, 0, 0}, {m_rule.m_iAccTypeIndex, m_rule.m_iFlipConnector, m_rule.m_iConWithCP, m_rule.m_iUseFirstHole, m_rule.m_iUseAlternativeSpacing})
        Assert.Equal({35.0, 12.0, 2.0}, {m_rule.m_dEdgeDistance, m_rule.m_dBoltDiam, m_rule.m_dBoltHoleTol})
        Assert.Equal({"AS 1111", "Nut and washer", "4.6"}, {m_rule.m_sBoltType, m_rule.m_sBoltSet, m_rule.m_sBoltGrade})
    End Sub

    <Fact>
    Public Sub SaveThenLoadGivesBackAllFourteenItems()
        ' Each of the fourteen fields gets a distinct value, so a value loaded into the wrong
        ' field would change the re-saved items.
        m_rule.m_sMainBeam = "UB" : m_rule.m_sSecondaryBeam = "C" : m_rule.m_iSubType = 1
        m_rule.m_iAccTypeIndex = 2 : m_rule.m_iFlipConnector = 3 : m_rule.m_iConWithCP = 4 : m_rule.m_iUseFirstHole = 5
        m_rule.m_dEdgeDistance = 6.5 : m_rule.m_sBoltType = "T" : m_rule.m_sBoltSet = "S" : m_rule.m_sBoltGrade = "G"
        m_rule.m_dBoltDiam = 7.5 : m_rule.m_dBoltHoleTol = 8.5 : m_rule.m_iUseAlternativeSpacing = 9
        Dim saved As New Filer()
        m_rule.Save(saved)

        Dim loaded As New Global.ANZPurlinAcc.ANZPurlinAcc()
        loaded.Load(saved)
        Dim resaved As New Filer()
        loaded.Save(resaved)

        Assert.Equal(14, saved.Items.Count)
        Assert.Equal(saved.Items, resaved.Items)
    End Sub

    <Fact>
    Public Sub TheSheetHasTwoPagesBoundToSavedItems()
        Dim sheet As New RuleUIBuilder()
        m_rule.GetRulePages(sheet)
        Dim saved As New Filer()
        m_rule.Save(saved)

        Assert.Equal(2, sheet.Pages.Count)
        ' Controls on both pages are flattened to their bound keys. Only 11 distinct keys appear,
        ' and each of them must be one of the fourteen saved items.
        Dim keys = sheet.Pages.SelectMany(Function(page) page).SelectMany(Function(control) control.Keys).ToList()
        Assert.Equal(11, keys.Distinct().Count())
        Assert.All(keys, Sub(key) Assert.Contains(key, saved.Items.Keys))
    End Sub

    <Fact>
    Public Sub CreateObjectsPlacesTheCleatShortensThePurlinAndBoltsBoth()
        Dim created = Create()

        Assert.Equal({"Support#1", "Feature#1", "Bolt#1", "Bolt#2"}, created.Select(Function(info) info.JointTransferId))
        Dim cleat = DirectCast(created(0).CreatedObject, SpecialPart)
        Assert.Equal({"PC200L", "PC200L"}, {cleat.ItemNumber, BlockName(cleat)})
        ' The cleat sits on the beam face (y 85.5), offset by the purlin's half width: x = 3000 +
        ' 38 = 3038.
        AssertAt(3038, 85.5, 0, Origin(cleat))

        Dim shortening = DirectCast(created(1).CreatedObject, BeamShortening)
        Dim purlinBolts = DirectCast(created(2).CreatedObject, InfinitMidScrewBoltPattern)
        ' The purlin bolts sit 100 past the face (85.5 + 100 = 185.5), and the shortening point
        ' sits 65 past it (150.5).
        AssertAt(3038, 185.5, 0, purlinBolts.Origin)
        AssertAt(3038, 150.5, 0, shortening.Point)
        ' The shortening cuts the purlin's start end, the end that touches the beam.
        Assert.Equal(Beam.eEnd.kStart, shortening.BeamEnd)
        Assert.Contains(shortening, m_purlin.Features)
        ' Purlin holes use spacing 110 with slotted 18 holes. The beam-side bolts below use 140
        ' with no slot.
        Assert.Equal({110.0, 18.0}, {purlinBolts.Dy, purlinBolts.HoleDefinitions(0).SlotLength})
        Assert.Equal(New FilerObject() {m_purlin, cleat}, purlinBolts.ConnectedObjects)

        Dim beamBolts = DirectCast(created(3).CreatedObject, InfinitMidScrewBoltPattern)
        Assert.Equal({140.0, 0.0}, {beamBolts.Dy, beamBolts.HoleDefinitions(0).SlotLength})
        Assert.Equal(New FilerObject() {m_beam, cleat}, beamBolts.ConnectedObjects)
    End Sub

    <Fact>
    Public Sub FlipTakesTheRightPartOnTheOtherSide()
        Dim cleat = DirectCast(Create("FlipConnection=1")(0).CreatedObject, SpecialPart)

        Assert.Equal("PC200R", BlockName(cleat))
        ' Flipping puts the cleat on the other side of the purlin: x = 3000 - 38 = 2962.
        AssertAt(2962, 85.5, 0, Origin(cleat))
    End Sub

    <Fact>
    Public Sub FirstHoleAndAlternativeSpacingChangeTheBolts()
        Dim created = Create("UseFirstHole=1", "UseAlternativeSpacing=1")

        Dim purlinBolts = DirectCast(created(2).CreatedObject, InfinitMidScrewBoltPattern)
        ' UseFirstHole moves the purlin bolts 55 closer to the face (185.5 to 130.5). Alternative
        ' spacing changes 110 to 70 on the purlin and 140 to 100 on the beam.
        AssertAt(3038, 130.5, 0, purlinBolts.Origin)
        Assert.Equal(70.0, purlinBolts.Dy)
        Assert.Equal(100.0, DirectCast(created(3).CreatedObject, InfinitMidScrewBoltPattern).Dy)
    End Sub

    <Fact>
    Public Sub ConWithCPAddsTheCPPartBehindTheBeamAndBoltsThroughThree()
        Dim created = Create("ConWithCP=1", "AccIndex=2")

        ' The CP part is created after the purlin bolts, so it becomes Support#2 and the beam
        ' bolts are last.
        Assert.Equal({"Support#1", "Feature#1", "Bolt#1", "Support#2", "Bolt#2"}, created.Select(Function(info) info.JointTransferId))
        Dim cpPart = DirectCast(created(3).CreatedObject, SpecialPart)
        Assert.Equal("CP200", BlockName(cpPart))
        ' The CP part sits on the beam's far face (y -85.5), at x 3088.
        AssertAt(3088, -85.5, 0, Origin(cpPart))
        Assert.Equal(New FilerObject() {m_beam, created(0).CreatedObject, cpPart}, DirectCast(created(4).CreatedObject, InfinitMidScrewBoltPattern).ConnectedObjects)
    End Sub

    <Fact>
    Public Sub AnAccIndexWithoutATypeRowCreatesNothing()
        ' An accessory index with no type row makes no part, shortening or bolt at all.
        Assert.Empty(Create("AccIndex=9"))
    End Sub

End Class
