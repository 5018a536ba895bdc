' Implements an Advance Steel joint rule that ties the end of one straight beam (the second
' selection, called the purlin here) to a perpendicular beam (the first selection) with
' block-based accessory parts, a shortening of the purlin and bolt groups. Query takes the two
' beams, checks that they are perpendicular, records the sub type and profile names, registers the
' beams as joint inputs and then fills the public fields through loadDefaultValues. Save, Load,
' GetRulePages and the rule store table all use the same string keys for those fields.
' CreateObjects reads the fields and the joint inputs, casts intersection rays to find insert
' points, places parts from a row of the RULE_ANZPurlinACC_Type table and hands every created
' object back to the joint. Query must set m_sMainBeam, m_sSecondaryBeam and m_iSubType before
' loadDefaultValues runs, because its lookup filters on them.
Imports System.IO
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.Modeler
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.ASSettings
Imports System.Runtime.CompilerServices

''' <summary>
''' Rule object the host drives through IRule. Its public fields are the whole persisted state, and
''' CreateObjects rebuilds all geometry from them and the joint inputs.
''' </summary>
Public Class ANZPurlinAcc

    Implements IRule


    ''' <summary>
    ''' Profile name of the first selected beam. GetConnectionSubType sets it, and loadDefaultValues
    ''' uses it as a match criterion.
    ''' </summary>
    Public m_sMainBeam As String
    Public m_sSecondaryBeam As String
    ''' <summary>
    ''' Always 0 or 1 as computed by GetConnectionSubType. It selects store rows and the body
    ''' context in the web case of CreateObjects.
    ''' </summary>
    Public m_iSubType As Integer

    ''' <summary>
    ''' Matched against the Key column of the accessory type table. Exactly one row must match, or
    ''' CreateObjects creates nothing. The hard-coded default is 1.
    ''' </summary>
    Public m_iAccTypeIndex As Integer
    ''' <summary>
    ''' 0 or 1. It picks the left or right part columns, which ray hit point to start from, the sign
    ''' of the placement direction and the sign of the bolt normal.
    ''' </summary>
    Public m_iFlipConnector As Integer
    ''' <summary>
    ''' 0 is the web case and 1 the flange case, per the Select Case in CreateObjects. Only 1
    ''' enables the extra CP part.
    ''' </summary>
    Public m_iConWithCP As Integer
    ''' <summary>
    ''' Chooses the cut-back distance in GetCutBackDistance: 0 adds both long legs, 1 uses LongLeg1
    ''' only.
    ''' </summary>
    Public m_iUseFirstHole As Integer
    ''' <summary>
    ''' Distance the shortening point is set back from the bolt insert point, against the connecting
    ''' direction. The hard-coded default is 35.
    ''' </summary>
    Public m_dEdgeDistance As Double


    ''' <summary>
    ''' Bolt fields are bound together to one bolt selector control and are passed unchanged to
    ''' every Creation.CreateBoltAt call.
    ''' </summary>
    Public m_sBoltType As String
    Public m_sBoltGrade As String
    Public m_sBoltSet As String
    Public m_dBoltDiam As Double
    Public m_dBoltHoleTol As Double
    ''' <summary>
    ''' Passed to CommonPAcc.GetHoleCentresFromHoleDef for both beams when CreateObjects sets the
    ''' hole spacing.
    ''' </summary>
    Public m_iUseAlternativeSpacing As Integer

    ''' <summary>
    ''' Backing store for JointId. Query and CreateObjects open the joint through it.
    ''' </summary>
    Private mJointID As Autodesk.AdvanceSteel.CADLink.Database.ObjectId = Nothing

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Interactive input step. Any failed check throws InvalidOperationException with a message
    ''' read from the UPS table, which aborts the rule.
    ''' </summary>
    Public Sub Query(ByVal UI As IUI) Implements IRule.Query


        'We just need to select two stright beams
        Dim _purlinSelectionFilter As New Autodesk.AdvanceSteel.CADAccess.ClassTypeFilter
        _purlinSelectionFilter.AppendAcceptedClass(Autodesk.AdvanceSteel.CADAccess.FilerObject.eObjectType.kCONSTRUCTIONELEMENT)

        Dim _tmpPoint As New Autodesk.AdvanceSteel.Geometry.Point3d

        'Select First Beam
        Dim _errorEnum As eUIErrorCodes = 0
        ' The error code comes back by reference. The number passed in is a prompt id.
        Dim _Beams() As Autodesk.AdvanceSteel.CADAccess.FilerObject = UI.SelectObjects(190030, _errorEnum) 'Select the Primatry Beam

        ' Either kind of empty selection aborts before the array is indexed.
        If (_errorEnum = eUIErrorCodes.eNoObjectSelected OrElse _errorEnum = eUIErrorCodes.eNoAcceptableObjectSelected) Then
            Throw New System.InvalidOperationException(AstCrtlDb.Instance.readUPS_PRP(190032))
        End If

        ' Only a single object is accepted for each pick. Selecting several objects throws the
        ' same message as selecting none.
        If (_Beams.Length > 1) Then
            Throw New System.InvalidOperationException(AstCrtlDb.Instance.readUPS_PRP(190032))
        End If

        'Select Second Beam
        _errorEnum = 0
        ' The error code is reset first so that a value left from the first pick cannot trigger
        ' the check below.
        Dim _Purlin() As Autodesk.AdvanceSteel.CADAccess.FilerObject = UI.SelectObjects(190031, _errorEnum) 'Select the Second Purlin

        If (_errorEnum = eUIErrorCodes.eNoObjectSelected OrElse _errorEnum = eUIErrorCodes.eNoAcceptableObjectSelected) Then
            Throw New System.InvalidOperationException(AstCrtlDb.Instance.readUPS_PRP(190032))
        End If

        If (_Purlin.Length > 1) Then
            Throw New System.InvalidOperationException(AstCrtlDb.Instance.readUPS_PRP(190032))
        End If

        'check if selected beams are perpendicular
        Dim _connectingBeam As Autodesk.AdvanceSteel.Modelling.StraightBeam = DirectCast(_Beams(0), Autodesk.AdvanceSteel.Modelling.StraightBeam)
        ' DirectCast throws InvalidCastException if a selected construction element is not a
        ' StraightBeam, so only straight beams get past this point.
        Dim _supportingPurlin As Autodesk.AdvanceSteel.Modelling.StraightBeam = DirectCast(_Purlin(0), Autodesk.AdvanceSteel.Modelling.StraightBeam)

        ' Runs before the perpendicular check. Besides the sub type, it stores both profile names
        ' that loadDefaultValues needs.
        m_iSubType = Me.GetConnectionSubType(_connectingBeam, _supportingPurlin)


        ' The direction sign of either beam does not matter here. Only the perpendicularity of the
        ' two axis vectors is tested.
        If (Not Me.AreBeamsPerpendicular(_connectingBeam, _supportingPurlin)) Then
            Throw New System.InvalidOperationException(AstCrtlDb.Instance.readUPS_PRP(190033))
        End If
        ' If the joint cannot be opened, the inputs are not set, but defaults are still loaded.
        Dim _Joint As IJoint = DatabaseManager.Open(Me.JointId)

        If IsNothing(_Joint) = False Then
            ' The order matters: CreateObjects reads element 0 as the connecting beam and element
            ' 1 as the supporting purlin.
            Dim objs As FilerObject() = {_Beams(0), _Purlin(0)}
            Dim SupOp = New Integer() {1, 1}

            _Joint.SetInputObjects(objs, SupOp)
        End If
        ' Must come last because its table lookup filters on the sub type and profile names set
        ' above.
        Me.loadDefaultValues()

    End Sub

    ''' <summary>
    ''' Writes version 1 followed by every field under a string key. These keys must stay identical
    ''' to those in Load, the control keys in GetRulePages and the column names read in
    ''' loadDefaultValues.
    ''' </summary>
    Public Sub Save(ByVal Filer As IFiler) Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.Save
        Filer.WriteVersion(1)
        Filer.WriteItem(Me.m_sMainBeam, "MainBeam")
        Filer.WriteItem(Me.m_sSecondaryBeam, "SecondaryBeam")

        Filer.WriteItem(Me.m_iSubType, "SubType")

        'Rule Properties
        Filer.WriteItem(Me.m_iAccTypeIndex, "AccIndex")
        Filer.WriteItem(Me.m_iFlipConnector, "FlipConnection")
        Filer.WriteItem(Me.m_iConWithCP, "ConWithCP")
        Filer.WriteItem(Me.m_iUseFirstHole, "UseFirstHole")
        Filer.WriteItem(Me.m_dEdgeDistance, "EdgeDistance")

        Filer.WriteItem(Me.m_sBoltType, "BoltType")
        Filer.WriteItem(Me.m_sBoltSet, "BoltSetName")
        Filer.WriteItem(Me.m_sBoltGrade, "BoltGrade")
        Filer.WriteItem(Me.m_dBoltDiam, "BoltDiameter")
        Filer.WriteItem(Me.m_dBoltHoleTol, "BoltTol")
        Filer.WriteItem(Me.m_iUseAlternativeSpacing, "UseAlternativeSpacing")
    End Sub

    Public Sub Load(ByVal Filer As IFiler) Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.Load
        ' Items are read by key, so their order here does not have to follow Save. Numeric items
        ' are converted back from the stored objects with Convert.
        Filer.ReadVersion()
        Me.m_sMainBeam = Filer.ReadItem("MainBeam")
        Me.m_sSecondaryBeam = Filer.ReadItem("SecondaryBeam")

        ' Restored for completeness, but CreateObjects recomputes the sub type from the current
        ' geometry.
        Me.m_iSubType = Convert.ToInt32(Filer.ReadItem("SubType"))

        'Rule Properties
        Me.m_iAccTypeIndex = Convert.ToInt32(Filer.ReadItem("AccIndex"))
        Me.m_iFlipConnector = Convert.ToInt32(Filer.ReadItem("FlipConnection"))
        Me.m_iConWithCP = Convert.ToInt32(Filer.ReadItem("ConWithCP"))
        Me.m_iUseFirstHole = Convert.ToInt32(Filer.ReadItem("UseFirstHole"))
        Me.m_dEdgeDistance = Convert.ToDouble(Filer.ReadItem("EdgeDistance"))

        Me.m_sBoltType = Filer.ReadItem("BoltType")
        Me.m_sBoltSet = Filer.ReadItem("BoltSetName")
        Me.m_sBoltGrade = Filer.ReadItem("BoltGrade")

        Me.m_dBoltDiam = Convert.ToDouble(Filer.ReadItem("BoltDiameter"))
        Me.m_dBoltHoleTol = Convert.ToDouble(Filer.ReadItem("BoltTol"))
        Me.m_iUseAlternativeSpacing = Convert.ToInt32(Filer.ReadItem("UseAlternativeSpacing"))
    End Sub

    ''' <summary>
    ''' Builds two property pages. Each control is bound by key to a field name that Save and Load
    ''' use, so the host reads and writes the values under those names.
    ''' </summary>
    Public Sub GetRulePages(ByVal Builder As IRuleUIBuilder) Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.GetRulePages
        Builder.SheetPromptId = 190200
        Builder.FirstPageBitmapIdx = 190004
        Builder.SheetDimension = IRuleUIBuilder.eSheetDimension.eAuto

        'Page 1
        Dim _propertyPage1 As Integer = Builder.BuildRulePage(190201, -1, 190005)

        ' The selector's table name is the same table GetDatabaseData reads, and its chosen value
        ' is stored under AccIndex, which CreateObjects matches against the Key column.
        Builder.AddSelectorCustom(_propertyPage1, AstCrtlDb.Instance.readUPS_PRP(190203), "AccIndex", "RULE_ANZPurlinACC_Type")
        Builder.AddCheckBox(_propertyPage1, AstCrtlDb.Instance.readUPS_PRP(190204), "FlipConnection")
        Builder.AddCheckBox(_propertyPage1, AstCrtlDb.Instance.readUPS_PRP(190205), "ConWithCP")
        Builder.AddCheckBox(_propertyPage1, AstCrtlDb.Instance.readUPS_PRP(190206), "UseFirstHole")

        'Page 2
        Dim _propertyPage2 As Integer = Builder.BuildRulePage(190202, -1, 190006)

        ' One control fills four keys at once: standard, grade, diameter and bolt set name.
        Builder.AddBoltSelector(_propertyPage2, AstCrtlDb.Instance.readUPS_PRP(190207), "BoltType", "BoltGrade", "BoltDiameter", "BoltSetName")

        Builder.AddTextBox(_propertyPage2, AstCrtlDb.Instance.readUPS_PRP(190209), "BoltTol", GetType(Double), Autodesk.AdvanceSteel.DotNetRoots.Units.Unit.eUnitType.kAutomatic)
        Builder.AddTextBox(_propertyPage2, AstCrtlDb.Instance.readUPS_PRP(190208), "EdgeDistance", GetType(Double), Autodesk.AdvanceSteel.DotNetRoots.Units.Unit.eUnitType.kAutomatic)
        Builder.AddCheckBox(_propertyPage2, AstCrtlDb.Instance.readUPS_PRP(190210), "UseAlternativeSpacing")
    End Sub

    ''' <summary>
    ''' Rebuilds every created object from the joint inputs. All geometry work runs inside one Try,
    ''' and any exception is shown in a message box.
    ''' </summary>
    Public Sub CreateObjects() Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.CreateObjects

        Dim _Joint As IJoint = TryCast(DatabaseManager.Open(Me.JointId), IJoint)
        ' The inputs come back in the order Query gave them.
        Dim _inputObjs As System.Collections.Generic.IEnumerable(Of Autodesk.AdvanceSteel.CADAccess.FilerObject) = _Joint.InputObjects

        Dim _createdObjs As New System.Collections.Generic.List(Of CreatedObjectInformation)()


        Try


            ' Any count other than two skips all creation, so an empty list is registered with the
            ' joint.
            If (_inputObjs.Count = 2) Then

                Dim _Obj1 As Autodesk.AdvanceSteel.CADAccess.FilerObject = _inputObjs.ElementAt(0)
                Dim _Obj2 As Autodesk.AdvanceSteel.CADAccess.FilerObject = _inputObjs.ElementAt(1)
                If (_Obj1 IsNot Nothing AndAlso _Obj2 IsNot Nothing) Then

                    ' Element 0 is the first selected beam and element 1 the second, following the
                    ' order set in Query.
                    Dim _connectingBeam As Autodesk.AdvanceSteel.Modelling.StraightBeam = DirectCast(_Obj1, Autodesk.AdvanceSteel.Modelling.StraightBeam)
                    Dim _supportingPurlin As StraightBeam = DirectCast(_Obj2, StraightBeam)
                    ' Recomputed from the current geometry, so moving a beam can switch the sub
                    ' type.
                    m_iSubType = Me.GetConnectionSubType(_connectingBeam, _supportingPurlin)
                    ' Returns Nothing when the table is missing (a message is shown). The later
                    ' Select on it then throws and is caught by the handler below.
                    Dim _DatabaseData As DataTable = GetDatabaseData()
                    ' The DSTV type of the purlin profile decides the body resolution. Type 14
                    ' uses the count body unless the connector is flipped. Every other type uses
                    ' the physical body.
                    Dim iTypeBeam As Integer = _supportingPurlin.GetProfType().GetDSTVValues().DSTVType
                    Dim _purlinIntersectionRay As IntersectionRay

                    If (iTypeBeam <> 14) Then
                        _purlinIntersectionRay = New IntersectionRay(_supportingPurlin, Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.bcPhysic)
                    Else
                        If (Me.m_iFlipConnector = 0) Then
                            _purlinIntersectionRay = New IntersectionRay(_supportingPurlin, Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.bcCount)
                        Else
                            _purlinIntersectionRay = New IntersectionRay(_supportingPurlin, Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.bcPhysic)
                        End If

                    End If

                    Dim HitId As Integer = 0
                    Dim PointSet As List(Of Autodesk.AdvanceSteel.Geometry.Point3d) = Nothing

                    Dim purlinMidPoint As Autodesk.AdvanceSteel.Geometry.Point3d = Geometry.GetMatrixOrigin(_supportingPurlin.PhysCSMid)
                    Dim mainMidPoint As Autodesk.AdvanceSteel.Geometry.Point3d = Geometry.GetMatrixOrigin(_connectingBeam.PhysCSMid)

                    ' Casts a ray from the purlin's mid point along the purlin's Y axis. Nothing
                    ' is created unless the ray hits.
                    If (_purlinIntersectionRay.IntersectWith(purlinMidPoint, Geometry.GetMatrixComponent(_supportingPurlin.CS, Geometry.norvalin_eMatrixVectors.norvalin_YVector), HitId)) Then
                        PointSet = _purlinIntersectionRay.GetHitPointArray().ToList()

                        ' Exactly two hit points are needed, because the flip setting later
                        ' chooses between PointSet(0) and PointSet(1).
                        If PointSet.Count = 2 Then
                            Dim Endenum As Autodesk.AdvanceSteel.Modelling.Beam.eEnd
                            Dim PurlinAttachPoint As Autodesk.AdvanceSteel.Geometry.Point3d

                            ' Finds the purlin end nearest the mid point of the connecting beam.
                            ' Endenum records which end it is and is reused for the shortening.
                            PurlinAttachPoint = Geometry.GetCloesetEndPoint(_supportingPurlin, Geometry.GetMidPointBetween(_connectingBeam.GetPointAtEnd(), _connectingBeam.GetPointAtStart()), Endenum)
                            ' Plane through the attach end, normal to the purlin's X axis.
                            Dim _Pln As New Plane(PurlinAttachPoint, Geometry.GetMatrixComponent(_supportingPurlin.CS, Geometry.norvalin_eMatrixVectors.norvalin_XVector))
                            ' The hit point minus its projection onto that plane points from the
                            ' attach end toward the hit point along the purlin axis. For example,
                            ' an end at axis position 0 and a hit at 2000 give a vector 2000 long
                            ' along X. This vector is the ray direction used on the connecting
                            ' beam.
                            Dim _connectingBeamVec As Autodesk.AdvanceSteel.Geometry.Vector3d = PointSet.Item(0).Subtract(PointSet.Item(0).OrthoProject(_Pln))


                            Dim _purlinConBodyContext As Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext

                            ' Body context for the ray on the connecting beam. In web mode,
                            ' profile 14 uses the physical body for sub type 0 and the count body
                            ' for sub type 1, and other profiles use the physical body. In flange
                            ' mode, profile 14 uses the physical body and other profiles use the
                            ' count body.
                            Select Case m_iConWithCP
                                '0 for web
                                Case 0
                                    If (iTypeBeam = 14) Then
                                        If m_iSubType = 0 Then
                                            _purlinConBodyContext = Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.bcPhysic
                                        Else
                                            _purlinConBodyContext = Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.bcCount
                                        End If
                                    Else
                                        _purlinConBodyContext = Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.bcPhysic
                                    End If
                                    'for flange
                                Case 1
                                    If (iTypeBeam <> 14) Then
                                        _purlinConBodyContext = Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.bcCount
                                    Else
                                        _purlinConBodyContext = Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.bcPhysic
                                    End If
                            End Select


                            ' Two rays are cast on the connecting beam. This one, with the chosen
                            ' context, gives the insert point. The always-physical ray below gives
                            ' SupportOpDist. Both use the same wide tolerance.
                            Dim _connectingBeamIntersectionRay As New IntersectionRay(_connectingBeam, _purlinConBodyContext)
                            Dim HitIDFlangeCon As Integer = 0
                            Dim FlangeConIntersect As Boolean = False

                            _connectingBeamIntersectionRay.SetTolerance(50000.0, 50000.0)
                            ' Try web intersection


                            Dim _connectingBeamIntersectionRayW As New IntersectionRay(_connectingBeam, Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.bcPhysic)
                            _connectingBeamIntersectionRayW.SetTolerance(50000.0, 50000.0)


                            Dim MidPoint As Autodesk.AdvanceSteel.Geometry.Point3d = Nothing

                            ' Plane through the connecting beam's mid point, normal to its Z axis.
                            ' Part and CP insert points are projected onto it.
                            Dim _insertPointPln As New Plane(mainMidPoint, Geometry.GetMatrixComponent(_connectingBeam.CS, Geometry.norvalin_eMatrixVectors.norvalin_ZVector))

                            'For angle
                            Dim _TipInsertPln As New Plane(purlinMidPoint, Geometry.GetMatrixComponent(_supportingPurlin.CS, Geometry.norvalin_eMatrixVectors.norvalin_ZVector))
                            Dim DirectionUsed As Autodesk.AdvanceSteel.Geometry.Vector3d = Nothing

                            ' Flip 0 starts from hit 0 and uses the purlin's +Y direction. Flip 1
                            ' starts from hit 1 and uses -Y. DirectionUsed then sets part
                            ' orientation and bolt offsets.
                            Select Case m_iFlipConnector

                                Case 0
                                    FlangeConIntersect = _connectingBeamIntersectionRay.IntersectWith(PointSet(0), _connectingBeamVec, HitIDFlangeCon)
                                    ' The return value of the physical ray is not checked, but its
                                    ' hit points are read later for SupportOpDist.
                                    _connectingBeamIntersectionRayW.IntersectWith(PointSet(0), _connectingBeamVec, HitIDFlangeCon)
                                    DirectionUsed = Geometry.GetMatrixComponent(_supportingPurlin.CS, Geometry.norvalin_eMatrixVectors.norvalin_YVector)


                                Case 1
                                    FlangeConIntersect = _connectingBeamIntersectionRay.IntersectWith(PointSet(1), _connectingBeamVec, HitIDFlangeCon)
                                    _connectingBeamIntersectionRayW.IntersectWith(PointSet(1), _connectingBeamVec, HitIDFlangeCon)

                                    DirectionUsed = Geometry.GetVectorInverse(Geometry.GetMatrixComponent(_supportingPurlin.CS, Geometry.norvalin_eMatrixVectors.norvalin_YVector), False)
                            End Select

                            ' MidPoint is the second hit of the chosen ray, projected onto the
                            ' connecting beam's mid plane.
                            If FlangeConIntersect Then

                                MidPoint = _connectingBeamIntersectionRay.HitPoint(1).OrthoProject(_insertPointPln)

                                ' The filter text becomes, for example, "Key = 1". Zero rows or
                                ' several rows skip all creation.
                                Dim DataRowArray() As DataRow = _DatabaseData.Select("Key = " + m_iAccTypeIndex.ToString)
                                Dim ACCTypeDataRow As DataRow = Nothing

                                'Only found if == 1
                                If DataRowArray.Count = 1 Then
                                    ACCTypeDataRow = DataRowArray(0)

                                    Dim PSToCreate As Autodesk.AdvanceSteel.Modelling.SpecialPart = Nothing
                                    ' Distance between the first two physical hits along the ray.
                                    ' It later offsets the CP insert point.
                                    Dim SupportOpDist As Double = _connectingBeamIntersectionRayW.HitPoint(1).DistanceTo(_connectingBeamIntersectionRayW.HitPoint(0))
                                    Dim iRole As Integer = 1

                                    ' Places the main accessory with X along the connecting vector
                                    ' and Y opposite DirectionUsed. If its block file is missing,
                                    ' nothing else is created: no shortening and no bolts.
                                    If Me.CreateAccCon(_createdObjs, ACCTypeDataRow, 0, MidPoint, _connectingBeamVec.Normalize(), Geometry.GetVectorInverse(DirectionUsed.Normalize(), False), "Support", iRole, PSToCreate) Then

                                        Dim BoltPos As Autodesk.AdvanceSteel.Geometry.Point3d = MidPoint
                                        ' Moves hit 1 along the connecting vector by the cut-back
                                        ' distance, then projects the result onto the purlin's mid
                                        ' plane. For example, legs of 40 and 30 with UseFirstHole
                                        ' 0 move it by 70.
                                        Dim SeconaryBeamInsertPoint As Autodesk.AdvanceSteel.Geometry.Point3d = Geometry.GetPointInDirection(_connectingBeamIntersectionRay.HitPoint(1), _connectingBeamVec, GetCutBackDistance(ACCTypeDataRow)).OrthoProject(_TipInsertPln)

                                        ' Passed to every CreateBoltAt call in this branch.
                                        Dim iBoltCounter as Integer =1
                                       ' Set Beam Shortening.
                                        Dim purlinShortening As BeamShortening = New BeamShortening()
                                        _supportingPurlin.AddFeature(purlinShortening)
                                        ' Shortens the purlin end chosen by Endenum at a point
                                        ' m_dEdgeDistance before the bolt point, against the
                                        ' connecting direction. With the default of 35, that point
                                        ' lies 35 back from SeconaryBeamInsertPoint.
                                        purlinShortening.Set(Geometry.GetPointInDirection(SeconaryBeamInsertPoint, _connectingBeamVec.Normalize(), -Me.m_dEdgeDistance), _connectingBeamVec, Endenum)
                                        
                                        ' Registers the shortening with the joint under the role
                                        ' "Feature".
                                        FinalizeObjectAsCreatedObjectInformaiton(purlinShortening, _createdObjs, "Feature", 1)

                                        ' Set Bolt
                                        Dim _vBolt As New System.Collections.Generic.List(Of Autodesk.AdvanceSteel.CADAccess.FilerObject)

                                        ' The first bolt group joins the purlin and the main
                                        ' accessory.
                                        _vBolt.Add(_supportingPurlin)
                                        _vBolt.Add(PSToCreate)
                                        Dim HoleDistFromCent As Double = 0
                                        Dim PurlinHoleDistFromCent As Double = 0
                                        Dim PcenterToCenterDistance As Double
                                        Dim PNCenterToCenterDistance As Double

                                        ' Returns the hole centre-to-centre spacing for each beam.
                                        ' The distance from centre comes back through the last
                                        ' argument.
                                        PcenterToCenterDistance = CommonPAcc.GetHoleCentresFromHoleDef(_supportingPurlin, Me.m_iUseAlternativeSpacing, PurlinHoleDistFromCent)
                                        PNCenterToCenterDistance = CommonPAcc.GetHoleCentresFromHoleDef(_connectingBeam, Me.m_iUseAlternativeSpacing, HoleDistFromCent)


                                        ' Bolts go at the purlin insert point, pointing against
                                        ' the connecting vector, with the connecting beam's Z axis
                                        ' as normal. Spacing comes from the purlin's hole
                                        ' definition.
                                        Creation.CreateBoltAt(_createdObjs, SeconaryBeamInsertPoint, _connectingBeamVec.Negate(), Geometry.GetMatrixComponent(_connectingBeam.CS, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), Me.m_sBoltType, Me.m_sBoltSet, Me.m_sBoltGrade, Me.m_dBoltDiam, Me.m_dBoltHoleTol, PcenterToCenterDistance, PurlinHoleDistFromCent, _vBolt, iBoltCounter)


                                        Dim BoltLinestoCreate As New System.Collections.Generic.List(Of Autodesk.AdvanceSteel.CADAccess.FilerObject)
                                        ' Short leg length of the selected type row. It offsets
                                        ' the second bolt group along DirectionUsed.
                                        Dim PLTLength As Double = ACCTypeDataRow.Item("ShortLeg1")


                                        ' Only in flange mode with a CP part name in the row.
                                        ' Otherwise the Else branch bolts the accessory directly
                                        ' to the connecting beam.
                                        If m_iConWithCP = 1 AndAlso ACCTypeDataRow.Item("PartNameCP").ToString() <> "" Then 'CP
                                            'Try with flange
                                            _connectingBeamIntersectionRay.BodyResolution = Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.bcCount
                                            ' Re-casts with the count body from hit 0 regardless
                                            ' of the flip. If this misses, no second bolt group is
                                            ' created.
                                            FlangeConIntersect = _connectingBeamIntersectionRay.IntersectWith(PointSet(0), _connectingBeamVec, HitIDFlangeCon)
                                            If (FlangeConIntersect) Then

                                                Dim NCPAcc As Autodesk.AdvanceSteel.Modelling.SpecialPart = Nothing

                                                ' Starts at hit 0, moves SupportOpDist along the
                                                ' connecting vector, steps back PLTLength along
                                                ' DirectionUsed, then projects onto the connecting
                                                ' beam's mid plane.
                                                Dim NCPInsertPos As Autodesk.AdvanceSteel.Geometry.Point3d = Geometry.GetPointInDirection(Geometry.GetPointInDirection(_connectingBeamIntersectionRay.HitPoint(0), _connectingBeamVec, SupportOpDist), DirectionUsed, -PLTLength).OrthoProject(_insertPointPln)

                                                ' The CP part swaps the axes used for the main
                                                ' accessory: X is opposite DirectionUsed and Y is
                                                ' the connecting vector.
                                                If Me.CreateAccCon(_createdObjs, ACCTypeDataRow, 1, NCPInsertPos, Geometry.GetVectorInverse(DirectionUsed.Normalize(), False), _connectingBeamVec.Normalize(), "Support", iRole, NCPAcc) Then
                                                    BoltLinestoCreate.Add(_connectingBeam)
                                                    BoltLinestoCreate.Add(PSToCreate)
                                                    BoltLinestoCreate.Add(NCPAcc)

                                                    ' Create Bolts
                                                    Creation.CreateBoltAt(_createdObjs, NCPInsertPos, DirectionUsed, If(m_iFlipConnector > 0, Geometry.GetVectorInverse(Geometry.GetMatrixComponent(_connectingBeam.CS, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), False), Geometry.GetMatrixComponent(_connectingBeam.CS, Geometry.norvalin_eMatrixVectors.norvalin_ZVector)), Me.m_sBoltType, Me.m_sBoltSet, Me.m_sBoltGrade, Me.m_dBoltDiam, Me.m_dBoltHoleTol, PNCenterToCenterDistance, HoleDistFromCent, BoltLinestoCreate, iBoltCounter)

                                                Else

                                                    ' If the CP block is missing, the bolt is still
                                                    ' placed at the CP position but passes only through
                                                    ' the main accessory.
                                                    BoltLinestoCreate.Add(PSToCreate)

                                                    Creation.CreateBoltAt(_createdObjs, NCPInsertPos, DirectionUsed, If(m_iFlipConnector > 0, Geometry.GetVectorInverse(Geometry.GetMatrixComponent(_connectingBeam.CS, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), False), Geometry.GetMatrixComponent(_connectingBeam.CS, Geometry.norvalin_eMatrixVectors.norvalin_ZVector)), Me.m_sBoltType, Me.m_sBoltSet, Me.m_sBoltGrade, Me.m_dBoltDiam, Me.m_dBoltHoleTol, PNCenterToCenterDistance, HoleDistFromCent, BoltLinestoCreate, iBoltCounter)
                                                End If
                                            End If
                                        Else
                                            ' Web mode or no CP part: bolts join the connecting
                                            ' beam and the accessory, PLTLength back from MidPoint
                                            ' along DirectionUsed.
                                            BoltLinestoCreate.Add(_connectingBeam)
                                            BoltLinestoCreate.Add(PSToCreate)
                                            Creation.CreateBoltAt(_createdObjs, Geometry.GetPointInDirection(BoltPos, DirectionUsed, -PLTLength), DirectionUsed, If(m_iFlipConnector > 0, Geometry.GetVectorInverse(Geometry.GetMatrixComponent(_connectingBeam.CS, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), False), Geometry.GetMatrixComponent(_connectingBeam.CS, Geometry.norvalin_eMatrixVectors.norvalin_ZVector)), Me.m_sBoltType, Me.m_sBoltSet, Me.m_sBoltGrade, Me.m_dBoltDiam, Me.m_dBoltHoleTol, PNCenterToCenterDistance, HoleDistFromCent, BoltLinestoCreate, iBoltCounter)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Shows the message and continues, so the objects made before the failure are still
            ' passed to the joint below.
            MsgBox(ex.Message, vbInformation, "Error in CreateObjects")
        End Try

        ' This runs after a reported exception too, so partial results are registered.
        _Joint.SetCreatedObjects(_createdObjs, True)

    End Sub

    Public Function GetTableName() As String
        ' Fully qualified name of the rule's store table in AstorRules.
        Return "AstorRules.RULE_ANZPurlinACC"
    End Function

    ''' <summary>
    ''' The host sets this before calling Query or CreateObjects, and both open the joint through
    ''' it.
    ''' </summary>
    Public Property JointId As Autodesk.AdvanceSteel.CADLink.Database.ObjectId Implements IRule.JointId

        Get
            Return mJointID
        End Get
        Set(ByVal value As Autodesk.AdvanceSteel.CADLink.Database.ObjectId)
            mJointID = value
        End Set
    End Property

    ''' <summary>
    ''' Fills the fields in three tiers: a store row matching the current beams, then a row whose
    ''' Comment is Default, then hard-coded values and AstorSettings values.
    ''' </summary>
    Private Sub loadDefaultValues()

        Dim IsDefaultValueAvail As Boolean = False

        Try
            If AstorRules.Instance.TableExist(c_IRULETABLENAME) Then
                Dim m_dtPurlinAccStore As DataTable = AstorRules.Instance.ReadTable(c_IRULETABLENAME)
                Dim drSelected As DataRow = Nothing

                ' A one-row table holds the current profile names and sub type. Each store row's
                ' values are then applied to it as Like patterns, so a store entry such as "ABC*"
                ' matches any profile name starting with ABC.
                Dim dtCriteria As New DataTable("Criteria")

                dtCriteria.Columns.Add("MainBeam", Type.GetType("System.String"))
                dtCriteria.Columns.Add("SecondaryBeam", Type.GetType("System.String"))
                dtCriteria.Columns.Add("SubType", Type.GetType("System.Int32"))

                Dim newRow As DataRow = dtCriteria.NewRow
                newRow("MainBeam") = Me.m_sMainBeam
                newRow("SecondaryBeam") = Me.m_sSecondaryBeam
                newRow("SubType") = Me.m_iSubType
                dtCriteria.Rows.Add(newRow)

                ' Rows are sorted by Key and restricted to the current sub type. ToTable keeps the
                ' view order, so the lowest matching Key wins.
                m_dtPurlinAccStore.DefaultView.Sort = "Key"
                Dim view As DataView = m_dtPurlinAccStore.DefaultView
                view.RowFilter = "SubType = " + Me.m_iSubType.ToString
                Dim m_dtTmp As DataTable = view.ToTable
                For i As Integer = 0 To m_dtTmp.Rows.Count - 1
                    Dim mainBeam As String = m_dtTmp.Rows(i)("MainBeam").ToString()
                    Dim sndBeam As String = m_dtTmp.Rows(i)("SecondaryBeam").ToString()
                    Dim subType As String = m_dtTmp.Rows(i)("SubType").ToString()

                    'We only looking for one match.
                    Dim sDtView As DataView = dtCriteria.DefaultView
                    sDtView.RowFilter = "MainBeam Like '" + mainBeam + "' AND SecondaryBeam Like '" + sndBeam + "' AND SubType = " + subType
                    ' The criteria table has one row, so a count of 1 means this store row
                    ' matched.
                    If sDtView.Count = 1 Then
                        drSelected = m_dtTmp.Rows(i)
                        IsDefaultValueAvail = True
                        Exit For
                    End If
                Next

                If IsDefaultValueAvail Then
                    With drSelected
                        Me.m_iFlipConnector = CInt(.Item("FlipConnection"))

                        Me.m_iAccTypeIndex = CInt(.Item("AccIndex"))
                        Me.m_iConWithCP = CInt(.Item("ConWithCP"))
                        Me.m_iUseFirstHole = CInt(.Item("UseFirstHole"))

                        Me.m_dEdgeDistance = CDbl(.Item("EdgeDistance"))

                        Me.m_dBoltDiam = CDbl(.Item("BoltDiameter"))
                        Me.m_dBoltHoleTol = CDbl(.Item("BoltTol"))

                        Me.m_sBoltType = CStr(.Item("BoltType"))
                        Me.m_sBoltSet = CStr(.Item("BoltSetName"))
                        Me.m_sBoltGrade = CStr(.Item("BoltGrade"))
                        Me.m_iUseAlternativeSpacing = CInt(.Item("UseAlternativeSpacing"))

                        DebugUtilities.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190034), True)
                    End With
                Else
                    ' Only the first row whose Comment is Default in one of the three listed
                    ' casings is used.
                    Dim drDefault() As DataRow = m_dtPurlinAccStore.Select("Comment = 'Default' OR Comment = 'default' OR Comment = 'DEFAULT'")
                    If drDefault.Length > 0 Then
                        With drDefault(0)
                            Me.m_iFlipConnector = CInt(.Item("FlipConnection"))
                            Me.m_iAccTypeIndex = CInt(.Item("AccIndex"))
                            Me.m_iConWithCP = CInt(.Item("ConWithCP"))
                            Me.m_iUseFirstHole = CInt(.Item("UseFirstHole"))

                            Me.m_dEdgeDistance = CDbl(.Item("EdgeDistance"))

                            Me.m_dBoltDiam = CDbl(.Item("BoltDiameter"))
                            Me.m_dBoltHoleTol = CDbl(.Item("BoltTol"))

                            Me.m_sBoltType = CStr(.Item("BoltType"))
                            Me.m_sBoltSet = CStr(.Item("BoltSetName"))
                            Me.m_sBoltGrade = CStr(.Item("BoltGrade"))
                            Me.m_iUseAlternativeSpacing = CInt(.Item("UseAlternativeSpacing"))

                            IsDefaultValueAvail = True

                            DebugUtilities.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190035), True)
                        End With
                    End If
                End If

            End If
        Catch ex As Exception
            ' Any failure, such as a missing column or a bad cast, falls through to the hard-coded
            ' values, even if some fields were already assigned.
            IsDefaultValueAvail = False
        End Try

        If Not IsDefaultValueAvail Then
            ' Last-resort values. Bolt settings come from the cold-rolled connection defaults in
            ' AstorSettings.
            Me.m_iFlipConnector = 0
            Me.m_iAccTypeIndex = 1
            Me.m_iConWithCP = 0
            Me.m_iUseFirstHole = 0
            Me.m_dEdgeDistance = 35

            Me.m_dBoltDiam = AstorSettings.Instance.GetDefaultDouble("C0_ColdRolledConnections_BoltDiameter")
            Me.m_dBoltHoleTol = AstorSettings.Instance.GetDefaultDouble("C0_ColdRolledConnections_HoleTolerance")
            Me.m_sBoltType = AstorSettings.Instance.GetDefaultString("C0_ColdRolledConnections_BoltStandard")
            Me.m_sBoltSet = AstorSettings.Instance.GetDefaultString("C0_ColdRolledConnections_BoltSet")
            Me.m_sBoltGrade = AstorSettings.Instance.GetDefaultString("C0_ColdRolledConnections_BoltGrade")
            Me.m_iUseAlternativeSpacing = 0

            DebugUtilities.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190036), True)
        End If
    End Sub

    ''' <summary>
    ''' Returns the distance the bolt point is moved from the accessory hit. Any value of
    ''' m_iUseFirstHole other than 0 or 1, or any read failure, gives 0.
    ''' </summary>
    Private Function GetCutBackDistance(ByVal ConnDataRow As DataRow) As Double

        Dim CutBackDistance As Double = 0

        Try

            Select Case Me.m_iUseFirstHole
                Case 0
                    ' For example, LongLeg1 = 40 and LongLeg2 = 30 give 70 here and 40 in the next
                    ' case.
                    CutBackDistance = ConnDataRow.Item("LongLeg1") + ConnDataRow.Item("LongLeg2")
                Case 1
                    CutBackDistance = ConnDataRow.Item("LongLeg1")
            End Select

        Catch ex As Exception

        End Try

        Return CutBackDistance

    End Function

    ''' <summary>
    ''' Compares the start-minus-end vectors of both beams, so the direction in which each beam was
    ''' drawn does not affect the result.
    ''' </summary>
    Private Function AreBeamsPerpendicular(ByVal ConnectingBeam As StraightBeam, ByVal SupportingPurlin As StraightBeam) As Boolean

        Dim BeamAVec As Autodesk.AdvanceSteel.Geometry.Vector3d = ConnectingBeam.GetPointAtStart().Subtract(ConnectingBeam.GetPointAtEnd())
        Dim BeamBVec As Autodesk.AdvanceSteel.Geometry.Vector3d = SupportingPurlin.GetPointAtStart().Subtract(SupportingPurlin.GetPointAtEnd())

        Return (BeamAVec.IsPerpendicularTo(BeamBVec))
    End Function

    ''' <summary>
    ''' Returns 0 when the connecting beam's Y axis points the same way as the purlin axis taken
    ''' from its attach end, and 1 otherwise. Both branches assign a value, so -1 is never returned.
    ''' It also records both profile names as a side effect.
    ''' </summary>
    Private Function GetConnectionSubType(ByVal ConnectingBeam As StraightBeam, ByVal SupportingPurlin As StraightBeam) As Integer

        Dim SubType As Integer = -1


        m_sMainBeam = ConnectingBeam.ProfName
        m_sSecondaryBeam = SupportingPurlin.ProfName

        Dim Endenum As Autodesk.AdvanceSteel.Modelling.Beam.eEnd
        ' The attach end is the purlin end nearest the mid point of the connecting beam, the same
        ' choice CreateObjects makes.
        Dim PurlinAttachPoint As Autodesk.AdvanceSteel.Geometry.Point3d = Geometry.GetCloesetEndPoint(SupportingPurlin, Geometry.GetMidPointBetween(ConnectingBeam.GetPointAtEnd(), ConnectingBeam.GetPointAtStart()), Endenum)
        Dim PurlinAxis As Autodesk.AdvanceSteel.Geometry.Vector3d = Geometry.AsVector(SupportingPurlin, PurlinAttachPoint).Normalize()
        If Geometry.GetMatrixComponent(ConnectingBeam.CS, Geometry.norvalin_eMatrixVectors.norvalin_YVector).IsCodirectionalTo(PurlinAxis) Then
            SubType = 0
        Else
            SubType = 1
        End If

        Return SubType
    End Function

    ''' <summary>
    ''' Returns the accessory type table, or Nothing after showing a message when the table is
    ''' absent.
    ''' </summary>
    Private Function GetDatabaseData() As DataTable

        Dim Output As DataTable = Nothing

        If AstorRules.Instance.TableExist("RULE_ANZPurlinACC_Type") Then
            Output = AstorRules.Instance.ReadTable("RULE_ANZPurlinACC_Type")
        Else
            MsgBox("Missing Table in AstorRules: RULE_ANZPurlinACC_Type")
        End If

        Return Output

    End Function

    ''' <summary>
    ''' Places one accessory block as a SpecialPart. It returns True only when the block file
    ''' exists. On False, PurlinAcc is left unchanged.
    ''' </summary>
    Private Function CreateAccCon(ByRef CreatedEntityCollection As List(Of CreatedObjectInformation), ByVal AccTypeDatRow As DataRow, ByVal ConOrCP As Integer, ByVal Origin As Autodesk.AdvanceSteel.Geometry.Point3d, ByVal XVec As Autodesk.AdvanceSteel.Geometry.Vector3d,
        ByVal YVec As Autodesk.AdvanceSteel.Geometry.Vector3d, ByVal Role As String, ByRef RoleNo As Integer, ByRef PurlinAcc As Autodesk.AdvanceSteel.Modelling.SpecialPart) As Boolean

        Dim HasCreated As Boolean = False
        Dim AccBlockId As Autodesk.AutoCAD.DatabaseServices.ObjectId = Nothing

        Dim BlockName As String = ""
        Dim ItemNumber As String = ""

        ' ConOrCP 0 takes the left or right part and commodity code columns by flip. ConOrCP 1
        ' takes the CP columns.
        Select Case ConOrCP
            Case 0
                Select Case Me.m_iFlipConnector
                    Case 0 'Angle Left
                        BlockName = AccTypeDatRow.Item("PartNameL")
                        ItemNumber = CStr(AccTypeDatRow.Item("CommCodeL"))
                    Case 1 'Angle Right
                        BlockName = AccTypeDatRow.Item("PartNameR")
                        ItemNumber = CStr(AccTypeDatRow.Item("CommCodeR"))
                End Select

            Case 1 'CP
                BlockName = AccTypeDatRow.Item("PartNameCP")
                ItemNumber = CStr(AccTypeDatRow.Item("CommCodeCP"))
        End Select

        If IsBlockFound(BlockName, AccBlockId) Then
            'Create SpecialPart using ObjectId
            Dim mtx As New Autodesk.AdvanceSteel.Geometry.Matrix3d
            ' Z is X cross Y, so X = (1,0,0) and Y = (0,1,0) give Z = (0,0,1). The two vectors
            ' passed in are expected to be perpendicular.
            mtx.SetCoordSystem(Origin, XVec, YVec, XVec.CrossProduct(YVec))

            PurlinAcc = New Autodesk.AdvanceSteel.Modelling.SpecialPart(mtx)
            ' Written to the database before the role, item number and block are set on it.
            PurlinAcc.WriteToDb()

            PurlinAcc.Role = Role
            PurlinAcc.ItemNumber = ItemNumber

            ' The AutoCAD block id is converted to an Advance Steel ObjectId through its OldId
            ' handle. The scale is 1.0.
            PurlinAcc.SetBlock(New Autodesk.AdvanceSteel.CADLink.Database.ObjectId(CType(AccBlockId.OldId, IntPtr)), 1.0)

            'FinalizeObjects

            FinalizeObjectAsCreatedObjectInformaiton(PurlinAcc, CreatedEntityCollection, Role, RoleNo)

            HasCreated = True
        Else
            'Missing File
            MsgBox("BlockName : " + BlockName + " Can not be found in Symbols Folder")
        End If


        Return HasCreated
    End Function
    ''' <summary>
    ''' Resolves a symbol file under DataPath/Shared/Support/Symbols. The return value reflects only
    ''' whether the file exists. The block id comes back through the second argument.
    ''' </summary>
    Private Function IsBlockFound(ByVal BlockName As String, ByRef m_oidBlockName As Autodesk.AutoCAD.DatabaseServices.ObjectId) As Boolean
        Dim bFound As Boolean = False

        Dim strSymbolFile As String = CStr(ASSettingsHandler.Instance.GetValue(c_MachineEnvironment, "DataPath", "") & "/Shared/Support/Symbols/") + BlockName

        bFound = System.IO.File.Exists(strSymbolFile)

        If bFound Then
            ' The block is looked up in the drawing by the file name without its extension. It is
            ' inserted from the DWG only when no block of that name is defined yet.
            Dim strBlockName As String = System.IO.Path.GetFileNameWithoutExtension(BlockName)
            If Not (DebugUtilities.IsBlockNameExist(strBlockName, m_oidBlockName, 1)) Then
                If (File.Exists(strSymbolFile)) Then

                    m_oidBlockName = DebugUtilities.InsertDwgAsBlock2(strSymbolFile, 1)
                Else
                    DebugUtilities.PrintMessage("Error In Database" & vbCrLf & strSymbolFile & "Doesn't exist!", False)
                End If
            End If
        End If

        Return bFound

    End Function

End Class
