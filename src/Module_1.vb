''' <summary>
''' Gives helpers for an AutoCAD/Advance Steel add-in: drawing debug lines and circles, looking up
''' and importing blocks, packaging created steel objects for a joint, and reading rule tables.
''' Every AutoCAD helper reaches the drawing through DocumentManager.MdiActiveDocument, so an active
''' document must be open. The finalize overloads share one pattern: set Role, build a
''' CreatedObjectInformation whose JointTransferId is "Role#RoleIndex", add it to the caller's list,
''' then advance the ByRef RoleIndex so repeated calls give distinct ids. Rule data flows from
''' GetTableData through GetTableDataFilteredByColumn into lookups such as
''' GetHoleCentresFromHoleDef, and a missing table yields Nothing at each stage rather than an
''' error.
''' </summary>
Module DebugUtilities

    ''' <summary>
    ''' AddLine and AddCircle do not read this constant; they draw only when their own
    ''' OverrideDebugStatus argument is True.
    ''' </summary>
    Public Const InDebugMode = False
    ''' <summary>
    ''' Writes to the active document's command line; without AddCarrageReturn no line break is
    ''' added, so consecutive messages run together on one line.
    ''' </summary>
    Public Sub PrintMessage(ByVal MessageNote As String, Optional ByVal AddCarrageReturn As Boolean = False)
        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(MessageNote + If(AddCarrageReturn, vbCrLf, ""))
    End Sub

    ''' <summary>
    ''' Draws a line into model space only when OverrideDebugStatus is True; with the default False
    ''' it returns False at once and touches no database. Returns True only after the transaction
    ''' commits.
    ''' </summary>
    Public Function AddLine(ByVal pt1 As Autodesk.AutoCAD.Geometry.Point3d, ByVal pt2 As Autodesk.AutoCAD.Geometry.Point3d, Optional OverrideDebugStatus As Boolean = False) As Boolean
        If OverrideDebugStatus = False Then
            Return False
        End If

        ' Open in a transaction so the block table and model space records are released when the
        ' Using block ends, whether or not the commit is reached.
        Dim mDocDB As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database

        Using Trans As Autodesk.AutoCAD.DatabaseServices.Transaction = mDocDB.TransactionManager.StartTransaction
            Dim BTId As Autodesk.AutoCAD.DatabaseServices.ObjectId = mDocDB.BlockTableId
            ' Reuses BTId: it first holds the block table id, then is overwritten with the id of
            ' the model space record read from that table.
            BTId = CType(BTId.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockTable).Item(Autodesk.AutoCAD.DatabaseServices.BlockTableRecord.ModelSpace)
            Dim oBTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = CType(BTId.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.BlockTableRecord)

            Dim line As Autodesk.AutoCAD.DatabaseServices.Line = Nothing

            Try
                line = New Autodesk.AutoCAD.DatabaseServices.Line(pt1, pt2)
                oBTR.AppendEntity(line)
                ' The new entity must be registered with the transaction after AppendEntity;
                ' otherwise the transaction would not manage the object and the commit would not
                ' finish it properly.
                Trans.AddNewlyCreatedDBObject(line, True)
                Trans.Commit()
                Return True
            Catch ex As Exception
                ' On any failure the error is shown in a message box and Commit is skipped, so
                ' disposing the transaction at End Using aborts it and no partial line is left in
                ' the drawing; execution then falls through to Return False.
                MsgBox(ex.Message, vbInformation, "Error in AddLine")
            End Try
        End Using

        Return False
    End Function


    ''' <summary>
    ''' Same flow as AddLine but for a circle of the given Radius centred on pt1; it draws only when
    ''' OverrideDebugStatus is True.
    ''' </summary>
    Public Function AddCircle(ByVal pt1 As Autodesk.AutoCAD.Geometry.Point3d, ByVal Radius As Double, Optional OverrideDebugStatus As Boolean = False) As Boolean
        If OverrideDebugStatus = False Then
            Return False
        End If

        Dim mDocDB As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database

        Using Trans As Autodesk.AutoCAD.DatabaseServices.Transaction = mDocDB.TransactionManager.StartTransaction
            Dim BTId As Autodesk.AutoCAD.DatabaseServices.ObjectId = mDocDB.BlockTableId
            BTId = CType(BTId.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockTable).Item(Autodesk.AutoCAD.DatabaseServices.BlockTableRecord.ModelSpace)
            Dim oBTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = CType(BTId.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.BlockTableRecord)

            Dim circle As Autodesk.AutoCAD.DatabaseServices.Circle = Nothing

            Try
                ' The normal (0,0,1) points along world Z, so the circle lies in a plane parallel
                ' to the world XY plane at pt1's Z height.
                circle = New Autodesk.AutoCAD.DatabaseServices.Circle(pt1, New Autodesk.AutoCAD.Geometry.Vector3d(0, 0, 1), Radius)
                oBTR.AppendEntity(circle)
                Trans.AddNewlyCreatedDBObject(circle, True)
                Trans.Commit()
                Return True
            Catch ex As Exception
                ' As in AddLine, the uncommitted transaction is aborted on dispose, so a failed
                ' circle adds nothing and the function returns False.
                MsgBox(ex.Message, vbInformation, "Error in Circle")
            End Try
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Reports whether the active drawing's block table has a block definition named BlockName.
    ''' BlockID and Units are assigned only when the name is found; otherwise the caller's variables
    ''' keep whatever values they already held.
    ''' </summary>
    Public Function IsBlockNameExist(ByVal BlockName As String, ByRef BlockID As Autodesk.AutoCAD.DatabaseServices.ObjectId, ByRef Units As Integer) As Boolean

        Dim mDoc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim mDocDB As Autodesk.AutoCAD.DatabaseServices.Database = mDoc.Database
        Dim mDocEd As Autodesk.AutoCAD.EditorInput.Editor = mDoc.Editor

        Dim IsBlockAlreadyExist As Boolean = False

        Dim bt As Autodesk.AutoCAD.DatabaseServices.BlockTable = Nothing
        Try
            ' The table is opened directly with Open, not through a transaction, so it must be
            ' closed explicitly; the Finally block does that.
            bt = CType(mDocDB.BlockTableId.Open(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockTable)
            If bt IsNot Nothing Then
                IsBlockAlreadyExist = bt.Has(BlockName)
                If IsBlockAlreadyExist = True Then
                    BlockID = bt.Item(BlockName)
                    ' The id's Database is the database that owns the block table, i.e. the active
                    ' drawing, so Units is the drawing's Insunits rather than a value stored on
                    ' the block definition.
                    Units = bt.Item(BlockName).Database.Insunits
                End If
            End If

        Catch
            ' Any exception is caught here and only reported on the command line; the function
            ' then returns whatever IsBlockAlreadyExist held when the exception occurred.
            mDocEd.WriteMessage(vbLf & "Invalid block name.")
        Finally
            ' Runs on success and on failure, so the directly opened table is always closed and
            ' disposed once it has been opened.
            If Not (Nothing Is bt) Then
                bt.Close()
                bt.Dispose()
            End If
        End Try
        Return IsBlockAlreadyExist
    End Function
    ''' <summary>
    ''' Reads the MEASUREMENT system variable; the returned Object is converted to Integer
    ''' implicitly.
    ''' </summary>
    Private Function GetMeasurement() As Integer
        Return Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("MEASUREMENT")
    End Function
    ''' <summary>
    ''' Returns the active drawing's Insunits value as an Integer, the same unit code that
    ''' IsBlockNameExist and InsertDwgAsBlock2 report through their Units argument.
    ''' </summary>
    Public Function GetCurrentInsertUnits() As Integer
        Dim mDoc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim mDocDB As Autodesk.AutoCAD.DatabaseServices.Database = mDoc.Database
        Dim mDocEd As Autodesk.AutoCAD.EditorInput.Editor = mDoc.Editor

        GetCurrentInsertUnits = mDocDB.Insunits
    End Function

    ''' <summary>
    ''' Loads a DWG file into a side database and copies it into the active drawing as a block
    ''' definition named after the file, returning that definition's id. Units receives the source
    ''' drawing's Insunits, so a caller can compare it with GetCurrentInsertUnits before scaling an
    ''' insert.
    ''' </summary>
    Public Function InsertDwgAsBlock2(ByVal fileName As String, ByRef Units As Integer) As Autodesk.AutoCAD.DatabaseServices.ObjectId
        Dim mDoc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim mDocDB As Autodesk.AutoCAD.DatabaseServices.Database = mDoc.Database

        ' Starts as ObjectId.Null; it stays Null only if Insert is never reached, and in that case
        ' an exception leaves the function instead of a return value.
        Dim blockID As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
        ' Create a new database for the drawing
        Using destDb As New Autodesk.AutoCAD.DatabaseServices.Database(False, True)
            ' Read in the block definition
            destDb.ReadDwgFile(fileName, IO.FileShare.Read, True, "")
            ' CloseInput(True) reads the whole file into memory and releases it before the side
            ' database is used as the Insert source.
            destDb.CloseInput(True)
            Units = destDb.Insunits
            ' The block name is the file name without folder or extension, e.g. "Cleat.dwg" gives
            ' "Cleat". The final True keeps the side database usable after the copy, and the Using
            ' block still disposes it.
            blockID = mDocDB.Insert(IO.Path.GetFileNameWithoutExtension(fileName), destDb, True)
        End Using
        Return blockID
    End Function

End Module

''' <summary>
''' Each overload turns one Advance Steel object into a CreatedObjectInformation entry. A Nothing
''' object returns False and leaves arrCOI and RoleIndex unchanged.
''' </summary>
Module ASFinaliseObjects

    ''' <summary>
    ''' Handles a beam shortening: sets its role, writes it to the database, and registers it with
    ''' PART_NUMBER as its only attribute.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformaiton(ByRef FinalObject As Autodesk.AdvanceSteel.Modelling.BeamShortening, ByRef arrCOI As List(Of Autodesk.AdvanceSteel.ConstructionTypes.CreatedObjectInformation),
        ByVal Role As String, ByRef RoleIndex As Integer) As Boolean

        ' False is the result unless the object is present; it is set to True only after the entry
        ' is added.
        FinalizeObjectAsCreatedObjectInformaiton = False

        If IsNothing(FinalObject) = False Then

            FinalObject.Role = Role
            ' Written before it is wrapped, so the object in the list already holds the role set
            ' just above.
            FinalObject.WriteToDb()

            Dim NewCreatedObject As New Autodesk.AdvanceSteel.ConstructionTypes.CreatedObjectInformation
            NewCreatedObject.CreatedObject = FinalObject
            ' With Role "Short" and RoleIndex 3 this gives "Short#3", and RoleIndex becomes 4
            ' below, so the next call with the same counter gives "Short#4".
            NewCreatedObject.JointTransferId = Role & "#" & RoleIndex.ToString

            ' Attro(0) declares a one-element array (upper bound 0) holding the single attribute.
            Dim Attro(0) As Autodesk.AdvanceSteel.Modelling.eObjectsAttribute
            Attro(0) = Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.PART_NUMBER
            NewCreatedObject.Attributes = Attro
            arrCOI.Add(NewCreatedObject)

            RoleIndex += 1
            FinalizeObjectAsCreatedObjectInformaiton = True

        End If

    End Function

    ''' <summary>
    ''' Handles a special part; unlike the beam shortening and plate overloads, it does not call
    ''' WriteToDb, so the object is passed on in whatever database state the caller left it.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformaiton(ByRef FinalObject As Autodesk.AdvanceSteel.Modelling.SpecialPart, ByRef arrCOI As List(Of Autodesk.AdvanceSteel.ConstructionTypes.CreatedObjectInformation),
        ByVal Role As String, ByRef RoleIndex As Integer) As Boolean

        FinalizeObjectAsCreatedObjectInformaiton = False

        If IsNothing(FinalObject) = False Then

            FinalObject.Role = Role

            Dim NewCreatedObject As New Autodesk.AdvanceSteel.ConstructionTypes.CreatedObjectInformation
            NewCreatedObject.CreatedObject = FinalObject
            NewCreatedObject.JointTransferId = Role & "#" & RoleIndex.ToString

            ' Lists the attributes recorded for a special part; the entry carries this array as
            ' given, in this order.
            NewCreatedObject.Attributes = New Autodesk.AdvanceSteel.Modelling.eObjectsAttribute() {
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_LENTH,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_WITDH,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_AREA,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_WEIGHT,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_HEIGHT,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.DIRECTION_MARK_1X,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.DIRECTION_MARK_1Y,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.DIRECTION_MARK_2X,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.DIRECTION_MARK_2Y,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_WEIGHT_BOLTS,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_HOLES_NUMBER,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_WELDS_LENGTH,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_FIGURE,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.PITCH_LINE_X,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.PITCH_LINE_Y,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.PITCH_LINE_BOLT,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.PITCH_LINE_ANGLE,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_1,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_2,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_3,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_4,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_5,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_6,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_7,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_8,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_9,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_10,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.GROUP_CODE,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.POS_DRAWING_MARK_X,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.POS_DRAWING_MARK_Z,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.POS_DRAWING_MARK_Y,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SIZE_DRAWING_MARK_X,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SIZE_DRAWING_MARK_Y,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SIZE_DRAWING_MARK_Z,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.POS_DRAWING_MARK_ROT_X,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.POS_DRAWING_MARK_ROT_Y,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.POS_DRAWING_MARK_ROT_Z}

            arrCOI.Add(NewCreatedObject)

            RoleIndex += 1
            FinalizeObjectAsCreatedObjectInformaiton = True

        End If

    End Function
    ''' <summary>
    ''' Handles a weld point. It also needs MyFilerList, the objects the weld is connected to.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformaiton(ByRef FinalObject As Autodesk.AdvanceSteel.Modelling.WeldPoint, ByRef arrCOI As List(Of Autodesk.AdvanceSteel.ConstructionTypes.CreatedObjectInformation),
        ByVal Role As String, ByRef RoleIndex As Integer, ByVal MyFilerList() As Autodesk.AdvanceSteel.CADAccess.FilerObject) As Boolean

        FinalizeObjectAsCreatedObjectInformaiton = False

        If IsNothing(FinalObject) = False Then

            FinalObject.Role = Role
            ' WriteToDb runs before Connect, so the weld is already in the database when it is
            ' linked to the objects in MyFilerList.
            FinalObject.WriteToDb()

            ' Connects the weld to every object in MyFilerList, using the fixed value 2 converted
            ' to eAssemblyLocation as the assembly location.
            FinalObject.Connect(MyFilerList, CType(2, Autodesk.AdvanceSteel.ConstructionTypes.AtomicElement.eAssemblyLocation))

            Dim NewCreatedObject As New Autodesk.AdvanceSteel.ConstructionTypes.CreatedObjectInformation
            NewCreatedObject.CreatedObject = FinalObject
            NewCreatedObject.JointTransferId = Role & "#" & RoleIndex.ToString

            ' Lists the weld attributes recorded for this entry; the array is new on each call, so
            ' entries share no array.
            NewCreatedObject.Attributes = New Autodesk.AdvanceSteel.Modelling.eObjectsAttribute() {
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.WELD_SPACE,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.WELD_TYPE,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SPACING1,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SPACING2,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SPACING3,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SPACING4,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.WELD_LEFT,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.WELD_QUALIFIER,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.WELD_BOTTOM,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.WELD_TOP,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.WELD_HEIGHT,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.WELD_LENGTH,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SYMBOL_OFFSET,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.START,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.END_LINE,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.END_BASIC_LENGTH,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.UPPER_LENGTH,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CONTINUOUS,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.ALLAROUND,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.INTERNAL,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.ALTERNATE,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.WELD_FACE,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.WELD_RIGHT,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.PITCH_LINE_X,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.PITCH_LINE_Y,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.DEPTH,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SIZE,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.PITCH_LINE_ANGLE}

            arrCOI.Add(NewCreatedObject)

            RoleIndex += 1
            FinalizeObjectAsCreatedObjectInformaiton = True

        End If

    End Function
    ''' <summary>
    ''' Handles a bolt pattern; as with SpecialPart, it sets the role without calling WriteToDb
    ''' before wrapping the object.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformaiton(ByRef FinalObject As Autodesk.AdvanceSteel.Modelling.InfinitMidScrewBoltPattern, ByRef arrCOI As List(Of Autodesk.AdvanceSteel.ConstructionTypes.CreatedObjectInformation),
        ByVal Role As String, ByRef RoleIndex As Integer) As Boolean

        FinalizeObjectAsCreatedObjectInformaiton = False

        If IsNothing(FinalObject) = False Then

            FinalObject.Role = Role

            Dim NewCreatedObject As New Autodesk.AdvanceSteel.ConstructionTypes.CreatedObjectInformation
            NewCreatedObject.CreatedObject = FinalObject
            NewCreatedObject.JointTransferId = Role & "#" & RoleIndex.ToString

            ' Bolt and hole attributes plus all ten custom attributes are recorded for this entry.
            NewCreatedObject.Attributes = New Autodesk.AdvanceSteel.Modelling.eObjectsAttribute() {
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.HOLE_LENGTH,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_LENTH,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.GAUGE,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_WEIGHT_BOLTS,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_HOLES_NUMBER,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.RECESS_TYPE_CUT1,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.RECESS_TYPE_CUT2,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CLASS_COMMENT_CUT1,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CLASS_COMMENT_CUT2,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CLASS_COMMENT,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.Other1,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_1,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_2,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_3,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_4,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_5,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_6,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_7,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_8,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_9,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_10
                }

            arrCOI.Add(NewCreatedObject)

            RoleIndex += 1
            FinalizeObjectAsCreatedObjectInformaiton = True

        End If

    End Function


    ''' <summary>
    ''' Handles a vertex fillet feature on a plate; it is written to the database and registered
    ''' with two attributes.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformaiton(ByRef FinalObject As Autodesk.AdvanceSteel.Modelling.PlateFeatVertFillet, ByRef arrCOI As List(Of Autodesk.AdvanceSteel.ConstructionTypes.CreatedObjectInformation),
        ByVal Role As String, ByRef RoleIndex As Integer) As Boolean

        FinalizeObjectAsCreatedObjectInformaiton = False

        If IsNothing(FinalObject) = False Then

            FinalObject.Role = Role
            FinalObject.WriteToDb()

            Dim NewCreatedObject As New Autodesk.AdvanceSteel.ConstructionTypes.CreatedObjectInformation
            NewCreatedObject.CreatedObject = FinalObject
            NewCreatedObject.JointTransferId = Role & "#" & RoleIndex.ToString

            NewCreatedObject.Attributes = New Autodesk.AdvanceSteel.Modelling.eObjectsAttribute() {
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.FEAT_LENTH,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.FEAT_HEIGHT
            }

            arrCOI.Add(NewCreatedObject)
            RoleIndex += 1
            FinalizeObjectAsCreatedObjectInformaiton = True

        End If

    End Function

    ''' <summary>
    ''' Handles a plate: sets the role, writes it to the database, and registers it with the longest
    ''' attribute list of the overloads.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformaiton(ByRef FinalObject As Autodesk.AdvanceSteel.Modelling.Plate, ByRef arrCOI As List(Of Autodesk.AdvanceSteel.ConstructionTypes.CreatedObjectInformation),
        ByVal Role As String, ByRef RoleIndex As Integer) As Boolean

        FinalizeObjectAsCreatedObjectInformaiton = False

        If IsNothing(FinalObject) = False Then

            FinalObject.Role = Role
            FinalObject.WriteToDb()

            Dim NewCreatedObject As New Autodesk.AdvanceSteel.ConstructionTypes.CreatedObjectInformation
            NewCreatedObject.CreatedObject = FinalObject
            NewCreatedObject.JointTransferId = Role & "#" & RoleIndex.ToString

            ' Plate attributes are recorded in this order; to change what is recorded for plates,
            ' edit only this array, since the other overloads build their own.
            NewCreatedObject.Attributes = New Autodesk.AdvanceSteel.Modelling.eObjectsAttribute() {
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.POS_NUMBER_X,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.POS_NUMBER_Y,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_LENTH,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CONCRETE_STRENGTH,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.GAUGE,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_WIDTH,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SIZE,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_AREA,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_WEIGHT,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_HEIGHT,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.DIRECTION_MARK_1X,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.DIRECTION_MARK_1Y,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.DIRECTION_MARK_2X,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.DIRECTION_MARK_2Y,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_WEIGHT_BOLTS,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_COG_X,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_COG_Y,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_COG_Z,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.HOLES_SPACING_1,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.HOLES_SPACING_2,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.HOLES_SPACING_3,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.HOLES_SPACING_4,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_HOLES_NUMBER,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_HOLES_OFFSET_BOTTOM,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_HOLES_OFFSET_TOP,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_WELDS_LENGTH,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_START_LEFT,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_SIZE,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_FIGURE,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.PITCH_LINE_X,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.PITCH_LINE_Y,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_UPPER_LENGTH,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_REBUSH,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SAVED_EDGE_DISTANCE,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_1,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_2,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_3,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_4,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_5,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_6,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_7,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_8,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_9,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.CUSTOM_ATTRIBUTE_10,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.GROUP_CODE,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.POS_DRAWING_MARK_X,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.POS_DRAWING_MARK_Z,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.POS_DRAWING_MARK_Y,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SIZE_DRAWING_MARK_X,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SIZE_DRAWING_MARK_Y,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.SIZE_DRAWING_MARK_Z,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.POS_DRAWING_MARK_ROT_X,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.POS_DRAWING_MARK_ROT_Y,
                Autodesk.AdvanceSteel.Modelling.eObjectsAttribute.POS_DRAWING_MARK_ROT_Z}

            ' The entry is appended to the caller's shared list, so list order follows the order
            ' of calls and matches the RoleIndex sequence.
            arrCOI.Add(NewCreatedObject)

            RoleIndex += 1
            FinalizeObjectAsCreatedObjectInformaiton = True

        End If

    End Function


End Module
'********************************************************************************
'** Common to All Projects
Public Module CommonPAcc
    ''' <summary>
    ''' c_TABLEPREFIX is built from this name plus an underscore, giving "RULE_ANZPurlinACC_".
    ''' </summary>
    Public Const c_IRULETABLENAME As String = "RULE_ANZPurlinACC"
    Public Const c_TABLEPREFIX As String = c_IRULETABLENAME & "_"
    Public Const c_MachineEnvironment As String = "HKEY_LOCAL_MACHINE\\Environment"

#Region "nested Starters"
    ''' <summary>
    ''' Returns the part of a combined profile string before the first "#@§@#" separator, e.g.
    ''' "A#@§@#B" gives "A". Without a separator the whole string is returned.
    ''' </summary>
    Public Function GetProfileClass(passedProfile As String) As String

        Dim Separator = "#@§@#"

        ' StringSplitOptions.None keeps empty pieces, so a string that starts with the separator
        ' yields an empty class.
        Dim arr = passedProfile.Split(New String() {Separator}, StringSplitOptions.None)

        GetProfileClass = arr(0)

    End Function
    ''' <summary>
    ''' Returns the piece between the first and second separators, e.g. "A#@§@#B" gives "B". A
    ''' string without the separator splits into one element, so indexing element 1 throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Function GetProfileName(passedProfile As String) As String

        Dim Separator = "#@§@#"

        Dim arr = passedProfile.Split(New String() {Separator}, StringSplitOptions.None)

        GetProfileName = arr(1)

    End Function

#End Region
    ''' <summary>
    ''' Copies x, y and z from an Advance Steel point into an AutoCAD point; GetASPointFromAcadPoint
    ''' below does the reverse.
    ''' </summary>
    Public Function GetAcadPointFromASPoint(passedPoint As Autodesk.AdvanceSteel.Geometry.Point3d) As Autodesk.AutoCAD.Geometry.Point3d

        GetAcadPointFromASPoint = New Autodesk.AutoCAD.Geometry.Point3d(passedPoint.x, passedPoint.y, passedPoint.z)

    End Function

    Public Function GetASPointFromAcadPoint(passedPoint As Autodesk.AutoCAD.Geometry.Point3d) As Autodesk.AdvanceSteel.Geometry.Point3d

        GetASPointFromAcadPoint = New Autodesk.AdvanceSteel.Geometry.Point3d(passedPoint.X, passedPoint.Y, passedPoint.Z)

    End Function

    ''' <summary>
    ''' Maps an Advance Steel object to the AutoCAD ObjectId of its representation: GetReprId gives
    ''' the Advance Steel database id, and its AsOldId value builds the AutoCAD id. The overloads
    ''' below differ only in parameter type.
    ''' </summary>
    Public Function GetAutoCADOID(PassedHole As Autodesk.AdvanceSteel.Modelling.ConnectionHolePlate) As Autodesk.AutoCAD.DatabaseServices.ObjectId

        Dim val As Autodesk.AdvanceSteel.CADLink.Database.ObjectId = Autodesk.AdvanceSteel.CADAccess.DatabaseManager.GetReprId(PassedHole)

        GetAutoCADOID = New Autodesk.AutoCAD.DatabaseServices.ObjectId(val.AsOldId)

    End Function

    Public Function GetAutoCADOID(PassedBeam As Autodesk.AdvanceSteel.Modelling.StraightBeam) As Autodesk.AutoCAD.DatabaseServices.ObjectId

        Dim val As Autodesk.AdvanceSteel.CADLink.Database.ObjectId = Autodesk.AdvanceSteel.CADAccess.DatabaseManager.GetReprId(PassedBeam)

        GetAutoCADOID = New Autodesk.AutoCAD.DatabaseServices.ObjectId(val.AsOldId)

    End Function
    Public Function GetAutoCADOID(PassedBeam As Autodesk.AdvanceSteel.Modelling.PolyBeam) As Autodesk.AutoCAD.DatabaseServices.ObjectId

        Dim val As Autodesk.AdvanceSteel.CADLink.Database.ObjectId = Autodesk.AdvanceSteel.CADAccess.DatabaseManager.GetReprId(PassedBeam)

        GetAutoCADOID = New Autodesk.AutoCAD.DatabaseServices.ObjectId(val.AsOldId)

    End Function


    Public Function GetAutoCADOID(PassedPlate As Autodesk.AdvanceSteel.Modelling.Plate) As Autodesk.AutoCAD.DatabaseServices.ObjectId

        Dim val As Autodesk.AdvanceSteel.CADLink.Database.ObjectId = Autodesk.AdvanceSteel.CADAccess.DatabaseManager.GetReprId(PassedPlate)

        GetAutoCADOID = New Autodesk.AutoCAD.DatabaseServices.ObjectId(val.AsOldId)

    End Function
    ''' <summary>
    ''' Looks up the first HoleDef row whose SectionName equals the beam's profile section name.
    ''' UseAlternaive 0 returns YSpace, 1 returns YSpaceAlt, and any other value returns 0 while
    ''' SlotValue is still set.
    ''' </summary>
    Public Function GetHoleCentresFromHoleDef(PassedBeam As Autodesk.AdvanceSteel.Modelling.StraightBeam, UseAlternaive As Integer, ByRef SlotValue As Double) As Double

        Dim rtnVal As Double = 0

        Dim myDataRow() As DataRow = GetTableDataFilteredByColumn("RULE_ANZBridging_HoleDef", "SectionName", PassedBeam.ProfSectionName)
        ' When the table is missing or no row matches, the function returns 0 and SlotValue keeps
        ' the caller's value.
        If IsNothing(myDataRow) = False AndAlso myDataRow.Length > 0 Then
            Select Case UseAlternaive
                Case 0
                    ' Only row 0 is read, so with duplicate section names the first row returned
                    ' by Select wins. The column value is converted to Double implicitly, and a
                    ' DBNull cell throws InvalidCastException.
                    rtnVal = myDataRow(0)("YSpace")
                Case 1
                    rtnVal = myDataRow(0)("YSpaceAlt")
            End Select
            SlotValue = myDataRow(0)("HoleSlotLengthOA")
        End If

        GetHoleCentresFromHoleDef = rtnVal

    End Function

    ''' <summary>
    ''' Returns the rows of a rule table where ColumnName equals the text Value, or Nothing when the
    ''' table does not exist. An empty array, not Nothing, means the table exists but no row
    ''' matched.
    ''' </summary>
    Public Function GetTableDataFilteredByColumn(TableName As String, ColumnName As String, Value As String) As DataRow()

        Dim dt As Data.DataTable = GetTableData(TableName)
        Dim dr As Data.DataRow() = Nothing

        If IsNothing(dt) = False Then
            ' Single quotes are doubled for the DataTable.Select expression language, e.g. Value
            ' "Z'200" on column SectionName gives the filter SectionName = 'Z''200'.
            dr = dt.Select(ColumnName & " = '" & Replace(Value, "'", "''") & "'")
        End If

        GetTableDataFilteredByColumn = dr

    End Function
    ''' <summary>
    ''' Integer overload: the number is written unquoted, e.g. column Id with value 5 gives the
    ''' filter Id = 5.
    ''' </summary>
    Public Function GetTableDataFilteredByColumn(TableName As String, ColumnName As String, Value As Integer) As DataRow()

        Dim dt As Data.DataTable = GetTableData(TableName)
        Dim dr As Data.DataRow() = Nothing

        If IsNothing(dt) = False Then
            dr = dt.Select(ColumnName & " = " & Value.ToString)
        End If

        GetTableDataFilteredByColumn = dr

    End Function

    ''' <summary>
    ''' Reads a whole table through the AstorRules singleton, checking TableExist first so that a
    ''' missing table returns Nothing instead of calling ReadTable.
    ''' </summary>
    Public Function GetTableData(TableName As String) As Data.DataTable

        Dim dt As Data.DataTable = Nothing

        If Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstorRules.Instance.TableExist(TableName) = True Then
            dt = Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstorRules.Instance.ReadTable(TableName)
        End If

        GetTableData = dt

    End Function


#Region "Process List Objects"

#End Region

End Module
