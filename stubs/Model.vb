' Stand-in of the host's model (Advance Steel), which no registry serves: objects, their database
' and the beam body that rays are cast against.
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.Geometry

Namespace Autodesk.AdvanceSteel.CADLink.Database

    ''' <summary>Two ids are equal when their handles are.</summary>
    Public Structure ObjectId
        Public ReadOnly Handle As IntPtr

        Public Sub New(handle As IntPtr)
            Me.Handle = handle
        End Sub

        Public Function AsOldId() As IntPtr
            Return Handle
        End Function
    End Structure

End Namespace

Namespace Autodesk.AdvanceSteel.CADAccess

    Public Class FilerObject
        Public Enum eObjectType
            kCONSTRUCTIONELEMENT
        End Enum

        Private m_id As ObjectId
        Public Property Role As String

        ''' <summary>Enters the object in the database, once, and gives it an id.</summary>
        Public Sub WriteToDb()
            If m_id.Handle = IntPtr.Zero Then m_id = DatabaseManager.Add(Me)
        End Sub

        Public Function GetObjectId() As ObjectId
            Return m_id
        End Function
    End Class

    Public Class DatabaseManager
        Private Shared ReadOnly Objects As New List(Of FilerObject)

        Friend Shared Function Add(entry As FilerObject) As ObjectId
            Objects.Add(entry)
            Return New ObjectId(New IntPtr(Objects.Count))
        End Function

        ''' <summary>The object with that id, or Nothing.</summary>
        Public Shared Function Open(id As ObjectId) As FilerObject
            Dim index As Integer = id.Handle.ToInt32() - 1
            Return If(index >= 0 AndAlso index < Objects.Count, Objects(index), Nothing)
        End Function

        Public Shared Function GetReprId(entry As FilerObject) As ObjectId
            Return entry.GetObjectId()
        End Function
    End Class

    Public Class ClassTypeFilter
        Public ReadOnly AcceptedClasses As New List(Of FilerObject.eObjectType)

        Public Sub AppendAcceptedClass(objectType As FilerObject.eObjectType)
            AcceptedClasses.Add(objectType)
        End Sub
    End Class

End Namespace

Namespace Autodesk.AdvanceSteel.Modeler

    Public Class BodyContext
        Public Enum eBodyContext
            bcPhysic
            bcCount
            kDetailed
            kNormal
        End Enum
    End Class

End Namespace

Namespace Autodesk.AdvanceSteel.Contours

    Public Class Hole
        Public Enum eHoleType
            kSlottedHole = 1
        End Enum

        Public Enum eSlottedHoleOrientation
            kXAxis
        End Enum
    End Class

End Namespace

Namespace Autodesk.AdvanceSteel.Connection

    ''' <summary>The construction objects that a bolt group's Connect made.</summary>
    Public Class Connection
        Private ReadOnly m_driven As List(Of PassiveConstructionObject)

        Public Sub New(driven As List(Of PassiveConstructionObject))
            m_driven = driven
        End Sub

        Public ReadOnly Property NumberOfDrivenConObj As Integer
            Get
                Return m_driven.Count
            End Get
        End Property

        Public Function GetDrivenConObj(index As Integer) As PassiveConstructionObject
            Return m_driven(index)
        End Function
    End Class

End Namespace

Namespace Autodesk.AdvanceSteel.Modelling

    Public Enum eObjectsAttribute
        ALLAROUND
        ALTERNATE
        CLASS_COMMENT
        CLASS_COMMENT_CUT1
        CLASS_COMMENT_CUT2
        CONCRETE_STRENGTH
        CONTINUOUS
        CUSTOM_ATTRIBUTE_1
        CUSTOM_ATTRIBUTE_2
        CUSTOM_ATTRIBUTE_3
        CUSTOM_ATTRIBUTE_4
        CUSTOM_ATTRIBUTE_5
        CUSTOM_ATTRIBUTE_6
        CUSTOM_ATTRIBUTE_7
        CUSTOM_ATTRIBUTE_8
        CUSTOM_ATTRIBUTE_9
        CUSTOM_ATTRIBUTE_10
        DEPTH
        DIRECTION_MARK_1X
        DIRECTION_MARK_1Y
        DIRECTION_MARK_2X
        DIRECTION_MARK_2Y
        END_BASIC_LENGTH
        END_LINE
        FEAT_HEIGHT
        FEAT_LENTH
        GAUGE
        GROUP_CODE
        HOLES_SPACING_1
        HOLES_SPACING_2
        HOLES_SPACING_3
        HOLES_SPACING_4
        HOLE_LENGTH
        INTERNAL
        Other1
        PART_NUMBER
        PITCH_LINE_ANGLE
        PITCH_LINE_BOLT
        PITCH_LINE_X
        PITCH_LINE_Y
        POS_DRAWING_MARK_ROT_X
        POS_DRAWING_MARK_ROT_Y
        POS_DRAWING_MARK_ROT_Z
        POS_DRAWING_MARK_X
        POS_DRAWING_MARK_Y
        POS_DRAWING_MARK_Z
        POS_NUMBER_X
        POS_NUMBER_Y
        RECESS_TYPE_CUT1
        RECESS_TYPE_CUT2
        SAVED_AREA
        SAVED_COG_X
        SAVED_COG_Y
        SAVED_COG_Z
        SAVED_EDGE_DISTANCE
        SAVED_FIGURE
        SAVED_HEIGHT
        SAVED_HOLES_NUMBER
        SAVED_HOLES_OFFSET_BOTTOM
        SAVED_HOLES_OFFSET_TOP
        SAVED_LENTH
        SAVED_REBUSH
        SAVED_SIZE
        SAVED_START_LEFT
        SAVED_UPPER_LENGTH
        SAVED_WEIGHT
        SAVED_WEIGHT_BOLTS
        SAVED_WELDS_LENGTH
        SAVED_WIDTH
        SAVED_WITDH
        SIZE
        SIZE_DRAWING_MARK_X
        SIZE_DRAWING_MARK_Y
        SIZE_DRAWING_MARK_Z
        SPACING1
        SPACING2
        SPACING3
        SPACING4
        START
        SYMBOL_OFFSET
        UPPER_LENGTH
        WELD_BOTTOM
        WELD_FACE
        WELD_HEIGHT
        WELD_LEFT
        WELD_LENGTH
        WELD_QUALIFIER
        WELD_RIGHT
        WELD_SPACE
        WELD_TOP
        WELD_TYPE
    End Enum

    Public Class DSTVValues
        Public ReadOnly DSTVType As Integer

        Public Sub New(dstvType As Integer)
            Me.DSTVType = dstvType
        End Sub
    End Class

    Public Class ProfileType
        Private ReadOnly m_values As DSTVValues

        Public Sub New(dstvType As Integer)
            m_values = New DSTVValues(dstvType)
        End Sub

        Public Function GetDSTVValues() As DSTVValues
            Return m_values
        End Function
    End Class

    ''' <summary>
    ''' A beam is a box: its width along CS Y, its height along CS Z, from start to end along CS X.
    ''' </summary>
    Public Class Beam
        Inherits FilerObject

        Public Enum eEnd
            kStart
            kEnd
        End Enum

        Public ReadOnly ProfName As String
        Public ReadOnly ProfSectionName As String
        Public ReadOnly Width As Double
        Public ReadOnly Height As Double
        Public ReadOnly Features As New List(Of FilerObject)
        Private ReadOnly m_profType As ProfileType
        Private ReadOnly m_start As Point3d
        Private ReadOnly m_end As Point3d

        Public Sub New(profileClass As String, section As String, dstvType As Integer, width As Double, height As Double, startPoint As Point3d, endPoint As Point3d)
            ProfName = profileClass & "#@§@#" & section
            ProfSectionName = section
            m_profType = New ProfileType(dstvType)
            Me.Width = width
            Me.Height = height
            m_start = New Point3d(startPoint)
            m_end = New Point3d(endPoint)
        End Sub

        Public Function GetProfType() As ProfileType
            Return m_profType
        End Function

        Public Function GetPointAtStart() As Point3d
            Return New Point3d(m_start)
        End Function

        Public Function GetPointAtEnd() As Point3d
            Return New Point3d(m_end)
        End Function

        Public ReadOnly Property CenterPoint As Point3d
            Get
                Return m_start + m_end.Subtract(m_start) * 0.5
            End Get
        End Property

        ''' <summary>X from start to end, Z as near world Z as X allows, Y = Z x X.</summary>
        Public ReadOnly Property CS As Matrix3d
            Get
                Return CoordSystemAt(m_start)
            End Get
        End Property

        Public ReadOnly Property PhysCSMid As Matrix3d
            Get
                Return CoordSystemAt(CenterPoint)
            End Get
        End Property

        Private Function CoordSystemAt(origin As Point3d) As Matrix3d
            Dim xAxis As Vector3d = m_end.Subtract(m_start).Normalize()
            Dim reference As Vector3d = If(xAxis.IsParallelTo(New Vector3d(0, 0, 1)), New Vector3d(1, 0, 0), New Vector3d(0, 0, 1))
            Dim zAxis As Vector3d = xAxis.CrossProduct(reference).CrossProduct(xAxis).Normalize()
            Return New Matrix3d().SetCoordSystem(origin, xAxis, zAxis.CrossProduct(xAxis), zAxis)
        End Function

        ''' <summary>The world box around the beam's body.</summary>
        Public ReadOnly Property GeomExtents As Extents
            Get
                Dim corners As List(Of Point3d) = GetCorners()
                Return New Extents(New Point3d(corners.Min(Function(p) p.x), corners.Min(Function(p) p.y), corners.Min(Function(p) p.z)),
                                   New Point3d(corners.Max(Function(p) p.x), corners.Max(Function(p) p.y), corners.Max(Function(p) p.z)))
            End Get
        End Property

        Private Function GetCorners() As List(Of Point3d)
            Dim origin As New Point3d, xAxis As New Vector3d, yAxis As New Vector3d, zAxis As New Vector3d
            CS.GetCoordSystem(origin, xAxis, yAxis, zAxis)
            Dim corners As New List(Of Point3d)
            For Each along As Double In {0, m_end.DistanceTo(m_start)}
                For Each across As Double In {-Width / 2, Width / 2}
                    For Each up As Double In {-Height / 2, Height / 2}
                        corners.Add(origin + xAxis * along + yAxis * across + zAxis * up)
                    Next
                Next
            Next
            Return corners
        End Function

        Public Sub AddFeature(feature As FilerObject)
            Features.Add(feature)
        End Sub
    End Class

    Public Class StraightBeam
        Inherits Beam

        Public Sub New(profileClass As String, section As String, dstvType As Integer, width As Double, height As Double, startPoint As Point3d, endPoint As Point3d)
            MyBase.New(profileClass, section, dstvType, width, height, startPoint, endPoint)
        End Sub
    End Class

    Public Class PolyBeam
        Inherits FilerObject
    End Class

    Public Class Plate
        Inherits FilerObject
    End Class

    Public Class PlateFeatVertFillet
        Inherits FilerObject
    End Class

    Public Class ConnectionHolePlate
        Inherits FilerObject
    End Class

    ''' <summary>
    ''' Casts a line against a beam's box. The body context changes nothing: every body is the box.
    ''' </summary>
    Public Class IntersectionRay
        Private ReadOnly m_beam As Beam
        Private m_behind As Double = Double.PositiveInfinity
        Private m_ahead As Double = Double.PositiveInfinity
        Private m_hits As New List(Of Point3d)

        Public Property BodyResolution As Modeler.BodyContext.eBodyContext

        Public Sub New(target As Beam, context As Modeler.BodyContext.eBodyContext)
            m_beam = target
            BodyResolution = context
        End Sub

        ''' <summary>Keeps only the hits at most behind before and ahead after the start point.</summary>
        Public Sub SetTolerance(behind As Double, ahead As Double)
            m_behind = behind
            m_ahead = ahead
        End Sub

        ''' <summary>
        ''' Finds where the whole line through startPoint crosses the box, keeps the hits within the
        ''' tolerance, sorted along the direction, and tells whether there is one.
        ''' </summary>
        Public Function IntersectWith(startPoint As Point3d, direction As Vector3d, ByRef count As Integer) As Boolean
            Dim origin As New Point3d, xAxis As New Vector3d, yAxis As New Vector3d, zAxis As New Vector3d
            m_beam.CS.GetCoordSystem(origin, xAxis, yAxis, zAxis)
            Dim unit As Vector3d = New Vector3d(direction).Normalize()
            Dim offset As Vector3d = startPoint.Subtract(origin)
            Dim near As Double = Double.NegativeInfinity
            Dim far As Double = Double.PositiveInfinity
            Dim axes() As Vector3d = {xAxis, yAxis, zAxis}
            Dim lows() As Double = {0, -m_beam.Width / 2, -m_beam.Height / 2}
            Dim highs() As Double = {m_beam.GetPointAtEnd().DistanceTo(m_beam.GetPointAtStart()), m_beam.Width / 2, m_beam.Height / 2}
            m_hits = New List(Of Point3d)
            For i As Integer = 0 To 2
                Dim position As Double = offset.DotProduct(axes(i))
                Dim speed As Double = unit.DotProduct(axes(i))
                If Math.Abs(speed) < 0.000000001 Then
                    If position < lows(i) OrElse position > highs(i) Then near = Double.PositiveInfinity
                Else
                    Dim first As Double = (lows(i) - position) / speed
                    Dim second As Double = (highs(i) - position) / speed
                    near = Math.Max(near, Math.Min(first, second))
                    far = Math.Min(far, Math.Max(first, second))
                End If
            Next
            If near <= far Then
                For Each t As Double In If(near = far, {near}, {near, far})
                    If t >= -m_behind AndAlso t <= m_ahead Then m_hits.Add(startPoint + unit * t)
                Next
            End If
            count = m_hits.Count
            Return count > 0
        End Function

        Public Function HitPoint(index As Integer) As Point3d
            Return m_hits(index)
        End Function

        Public Function GetHitPointArray() As Point3d()
            Return m_hits.ToArray()
        End Function

        Public Function GetFirst() As Point3d
            Return m_hits.First()
        End Function

        Public Function GetLast() As Point3d
            Return m_hits.Last()
        End Function

        Public Function GetHighestZPoint() As Point3d
            Return m_hits.OrderBy(Function(p) p.z).Last()
        End Function

        Public Function GetLowestZPoint() As Point3d
            Return m_hits.OrderBy(Function(p) p.z).First()
        End Function
    End Class

    ''' <summary>A part drawn from a block, placed by its matrix.</summary>
    Public Class SpecialPart
        Inherits FilerObject

        Public ReadOnly Placement As Matrix3d
        Public Property ItemNumber As String
        Public BlockId As ObjectId
        Public Scale As Double

        Public Sub New(placement As Matrix3d)
            Me.Placement = placement
        End Sub

        Public Sub SetBlock(id As ObjectId, scale As Double)
            BlockId = id
            Me.Scale = scale
        End Sub
    End Class

    ''' <summary>Cuts a beam's end back to the plane through Point, square to Direction.</summary>
    Public Class BeamShortening
        Inherits FilerObject

        Public Point As Point3d
        Public Direction As Vector3d
        Public BeamEnd As Beam.eEnd

        Public Sub [Set](point As Point3d, direction As Vector3d, beamEnd As Beam.eEnd)
            Me.Point = New Point3d(point)
            Me.Direction = New Vector3d(direction)
            Me.BeamEnd = beamEnd
        End Sub
    End Class

    Public Class WeldPattern
        Inherits FilerObject

        Public Enum eSeamPosition
            kUpperSeam
        End Enum
    End Class

    Public Class WeldPoint
        Inherits WeldPattern

        Public ReadOnly Origin As Point3d
        Public ReadOnly XAxis As Vector3d
        Public ReadOnly YAxis As Vector3d
        Public ReadOnly WeldTypes As New Dictionary(Of eSeamPosition, Integer)
        Public Property Thickness As Double
        Public ConnectedObjects() As FilerObject = {}

        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            Me.Origin = New Point3d(origin)
            Me.XAxis = New Vector3d(xAxis)
            Me.YAxis = New Vector3d(yAxis)
        End Sub

        Public Sub SetWeldType(position As eSeamPosition, weldType As Integer)
            WeldTypes(position) = weldType
        End Sub

        Public Sub Connect(objects() As FilerObject, location As AtomicElement.eAssemblyLocation)
            ConnectedObjects = objects
        End Sub
    End Class

    Public Class HoleDefinition
        Public ChangedByUser As Integer
        Public ConnElemIndex As Integer
        Public HoleType As Contours.Hole.eHoleType
        Public SlotLength As Double
        Public Direction As Contours.Hole.eSlottedHoleOrientation
        Public HoleDiameter As Double
        Public Alpha_e As Double
        Public HoleTolerance As Double
    End Class

    ''' <summary>A bolt group of Nx by Ny bolts at Dy apart along its Y axis.</summary>
    Public Class InfinitMidScrewBoltPattern
        Inherits FilerObject

        Public ReadOnly Origin As Point3d
        Public ReadOnly XAxis As Vector3d
        Public ReadOnly YAxis As Vector3d
        Public Property Nx As Integer
        Public Property Ny As Integer
        Public Property Dy As Double
        Public Property Standard As String
        Public Property BoltAssembly As String
        Public Property Grade As String
        Public Property ScrewDiameter As Double
        Public Property HoleTolerance As Double
        Public ConnectedObjects() As FilerObject = {}
        Public ReadOnly HoleDefinitions As New Dictionary(Of Integer, HoleDefinition)
        Private m_connection As Connection.Connection

        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            Me.Origin = New Point3d(origin)
            Me.XAxis = New Vector3d(xAxis)
            Me.YAxis = New Vector3d(yAxis)
        End Sub

        ''' <summary>Bolts the objects together; the connection drives one object made from them.</summary>
        Public Sub Connect(objects() As FilerObject, location As AtomicElement.eAssemblyLocation)
            ConnectedObjects = objects
            Dim driven As New ConnectionConstructionObject()
            driven.Drivers.AddRange(objects.Select(Function(o) o.GetObjectId()))
            m_connection = New Connection.Connection(New List(Of PassiveConstructionObject) From {driven})
        End Sub

        Public Sub SetHoleDefinition(index As Integer, definition As HoleDefinition)
            HoleDefinitions(index) = definition
        End Sub

        ''' <summary>Nothing until Connect runs.</summary>
        Public Function GetConnection() As Connection.Connection
            Return m_connection
        End Function
    End Class

End Namespace
