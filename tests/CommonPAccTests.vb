Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.Modelling
Imports Xunit
Imports AS3d = Autodesk.AdvanceSteel.Geometry
Imports Acad3d = Autodesk.AutoCAD.Geometry

Public Class CommonPAccTests

    ''' <summary>
    ''' Two section rows. The second name contains an apostrophe, so the text filter is checked on a
    ''' quoted value. Each column takes its type from the first row, so SectionName is String and
    ''' the other three columns are Double.
    ''' </summary>
    Private Shared Function HoleDef() As DataTable
        Return NewTable("RULE_ANZBridging_HoleDef", {"SectionName", "YSpace", "YSpaceAlt", "HoleSlotLengthOA"},
                        {"C20019", 110.0, 140.0, 18.0}, {"C10'15", 40.0, 50.0, 0.0})
    End Function

    ''' <summary>
    ''' The purlin runs 6000 along Y from the origin, and its profile class "C" goes into ProfName
    ''' ahead of the section name.
    ''' </summary>
    Private Shared Function Purlin(section As String) As StraightBeam
        Return New StraightBeam("C", section, 4, 76, 203, New AS3d.Point3d(0, 0, 0), New AS3d.Point3d(0, 6000, 0))
    End Function

    <Fact>
    Public Sub TableLookUpsFilterByTextAndByNumber()
        ' Key is typed Integer because the first row holds 1, so the filter below must match the
        ' Integer 2 against that column and not a string.
        UseTables(HoleDef(), NewTable("RULE_ANZPurlinACC_Type", {"Key", "PartNameL"}, {1, "CleatL.dwg"}, {2, "CleatL2.dwg"}))

        Assert.Equal(2, CommonPAcc.GetTableData("RULE_ANZBridging_HoleDef").Rows.Count)
        Assert.Equal(40.0, CommonPAcc.GetTableDataFilteredByColumn("RULE_ANZBridging_HoleDef", "SectionName", "C10'15")(0)("YSpace"))
        ' A section with no row gives an empty result. Only a table file that does not exist gives
        ' Nothing.
        Assert.Empty(CommonPAcc.GetTableDataFilteredByColumn("RULE_ANZBridging_HoleDef", "SectionName", "Z20019"))
        Assert.Equal("CleatL2.dwg", CommonPAcc.GetTableDataFilteredByColumn("RULE_ANZPurlinACC_Type", "Key", 2)(0)("PartNameL"))
    End Sub

    <Fact>
    Public Sub MissingTableGivesNothing()
        ' With no tables, the folder holds only Strings.xml, so every rule table file is absent.
        UseTables()

        Assert.Null(CommonPAcc.GetTableData("RULE_ANZBridging_HoleDef"))
        Assert.Null(CommonPAcc.GetTableDataFilteredByColumn("RULE_ANZBridging_HoleDef", "SectionName", "C20019"))
        Dim slot As Double = 7
        ' With no table the result is 0, and the ByRef slot argument is not written, so it keeps
        ' its incoming 7.
        Assert.Equal(0.0, CommonPAcc.GetHoleCentresFromHoleDef(Purlin("C20019"), 0, slot))
        Assert.Equal(7.0, slot)
    End Sub

    <Fact>
    Public Sub HoleCentresComeFromTheSectionsRow()
        UseTables(HoleDef())
        Dim slot As Double = 0

        ' Index 0 takes YSpace (110) and index 1 takes YSpaceAlt (140). The ByRef slot is filled
        ' from HoleSlotLengthOA, which is 18 for C20019.
        Assert.Equal(110.0, CommonPAcc.GetHoleCentresFromHoleDef(Purlin("C20019"), 0, slot))
        Assert.Equal(18.0, slot)
        Assert.Equal(140.0, CommonPAcc.GetHoleCentresFromHoleDef(Purlin("C20019"), 1, slot))
        slot = 5
        ' An unknown section returns 0 and leaves the slot at the caller's 5.
        Assert.Equal(0.0, CommonPAcc.GetHoleCentresFromHoleDef(Purlin("Z20019"), 0, slot))
        Assert.Equal(5.0, slot)
    End Sub

    <Fact>
    Public Sub ProfileNameSplitsAtTheWholeSeparator()
        Dim name As String = Purlin("C20019").ProfName

        ' ProfName joins class and section with a multi-character separator. In "B#2#@§@#A@1", the
        ' single '#' and '@' do not split, so the name part is "A@1". A string without the
        ' separator is its own class, while asking for the name part throws because the second
        ' piece is missing.
        Assert.Equal("C", CommonPAcc.GetProfileClass(name))
        Assert.Equal("C20019", CommonPAcc.GetProfileName(name))
        Assert.Equal("A@1", CommonPAcc.GetProfileName("B#2#@§@#A@1"))
        Assert.Equal("C20019", CommonPAcc.GetProfileClass("C20019"))
        Assert.Throws(Of IndexOutOfRangeException)(Function() CommonPAcc.GetProfileName("C20019"))
    End Sub

    <Fact>
    Public Sub PointsAndIdsCrossBetweenTheTwoApis()
        ' Each coordinate is carried across unchanged, with its sign kept.
        Dim acadPoint As Acad3d.Point3d = CommonPAcc.GetAcadPointFromASPoint(New AS3d.Point3d(1.5, -2, 3))
        Assert.Equal({1.5, -2.0, 3.0}, {acadPoint.X, acadPoint.Y, acadPoint.Z})
        Dim asPoint As AS3d.Point3d = CommonPAcc.GetASPointFromAcadPoint(New Acad3d.Point3d(4, 5, -6))
        Assert.Equal({4.0, 5.0, -6.0}, {asPoint.x, asPoint.y, asPoint.z})

        Dim beam As StraightBeam = Purlin("C20019")
        Dim plate As New Plate, polyBeam As New PolyBeam, hole As New ConnectionHolePlate
        ' Each object is written to the database first, so that it has an ObjectId to compare.
        For Each entry As FilerObject In {beam, plate, polyBeam, hole}
            entry.WriteToDb()
        Next
        ' For each of the four object kinds, the AutoCAD id must carry the same old id as the
        ' Advance Steel id.
        Assert.Equal(beam.GetObjectId().AsOldId, CommonPAcc.GetAutoCADOID(beam).OldId)
        Assert.Equal(plate.GetObjectId().AsOldId, CommonPAcc.GetAutoCADOID(plate).OldId)
        Assert.Equal(polyBeam.GetObjectId().AsOldId, CommonPAcc.GetAutoCADOID(polyBeam).OldId)
        Assert.Equal(hole.GetObjectId().AsOldId, CommonPAcc.GetAutoCADOID(hole).OldId)
        Assert.NotEqual(CommonPAcc.GetAutoCADOID(beam).OldId, CommonPAcc.GetAutoCADOID(plate).OldId)
    End Sub

End Class
