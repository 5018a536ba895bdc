Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling

Module Geometry

	''' <summary>
	''' Enumerates the three vectors that define a coordinate system matrix.
	''' </summary>
	Public Enum norvalin_eMatrixVectors

		norvalin_XVector = 1
		norvalin_YVector = 2
		norvalin_ZVector = 3

	End Enum

	''' <summary>
	''' Enumerates the location of the things on the beam
	''' </summary>
	Public Enum norvalin_eBeamPlanes

		norvalin_BeamWeb = 1
		norvalin_BeamFlange = 2

	End Enum

	''' <summary>
	''' Get a point in the DIRECTION specified at the specified DISTANCE from the ORIGON point.
	''' </summary>
	''' <param name="OriginPoint">Starting point in space to move from.</param>
	''' <param name="Direction">Relational vector to base movement on.</param>
	''' <param name="Distance">Distance to travel in the Direction from the OriginPoint.</param>
	''' <returns>The OriginPoint moved in the direction of DIRECTION from by the amount DISTANCE.</returns>
	''' <remarks>Moves from OriginPoint in the Direction by the amount specified.</remarks>
	Public Function GetPointInDirection(OriginPoint As Point3d, Direction As Vector3d, Distance As Double) As Point3d

		Dim newPoint As New Point3d()

		newPoint.Set(OriginPoint.x, OriginPoint.y, OriginPoint.z)

		Dim FudgeVec As Vector3d = New Vector3d(Direction)

		'Set a copy of the described vector to a unit vector, leaving the caller's vector as it is.
		FudgeVec.Normalize()

		' Direction is made unit length so only Distance sets how far to move: from (1,1,1) with
		' direction (0,0,5) and distance 2 the result is (1,1,3).
		Return newPoint + (FudgeVec * Distance)

	End Function

	''' <summary>
	''' MaxDistance is both the starting threshold and the result. A point must be strictly farther
	''' than it, so ties keep the first point found. An empty list, or no point beating the seed,
	''' returns Nothing. Points lying on the plane never qualify, even with a seed of 0.
	''' </summary>
	Public Function GetPointFarFromPlane(TestPoints As List(Of Point3d), TestPlane As Plane, ByRef MaxDistance As Double) As Point3d

		Dim FurthestPoint As Point3d = Nothing

		For Each CloudPoint In TestPoints

			Dim ProjectedPoint As Point3d = CloudPoint.OrthoProject(TestPlane)

			If Not IsNothing(ProjectedPoint) Then

				Dim Distance As Double = CloudPoint.DistanceTo(ProjectedPoint)

				If Distance > MaxDistance Then

					MaxDistance = Distance
					FurthestPoint = New Point3d(CloudPoint)

				End If

			End If

		Next

		Return FurthestPoint

	End Function

	''' <summary>
	''' Creates a vector between two points as indicated by the beam object.  Can create either way.
	''' </summary>
	''' <param name="CurrentBeam">The beam object to use as the base of the vector.</param>
	''' <param name="RelationalEndPoint">Optional point in space to use as the reference end.</param>
	''' <returns>A vector that starts at the nearest end of the beam to the OPTIONAL point specified and ends at the other.</returns>
	''' <remarks>If the optional point is not specified the vector will be created from the start of the beam to the end.</remarks>
	Public Function AsVector(CurrentBeam As StraightBeam, Optional RelationalEndPoint As Point3d = Nothing) As Vector3d

		Dim ReturnVector As Vector3d = Nothing

		If Not IsNothing(RelationalEndPoint) Then

			Dim StartingEndpoint As Point3d = Nothing

			'This creates a vector from the end nearest the optional point to the other end.

			Dim EndPntDist As Double = CurrentBeam.GetPointAtEnd.DistanceTo(RelationalEndPoint)
			Dim StartPntDist As Double = CurrentBeam.GetPointAtStart.DistanceTo(RelationalEndPoint)

			If EndPntDist < StartPntDist Then

				StartingEndpoint = CurrentBeam.GetPointAtStart()

			Else

				StartingEndpoint = CurrentBeam.GetPointAtEnd

			End If

			ReturnVector = StartingEndpoint.Subtract(If(EndPntDist < StartPntDist, CurrentBeam.GetPointAtEnd, CurrentBeam.GetPointAtStart))

		Else

			'Create a vector going from the start point to the end point.

			ReturnVector = CurrentBeam.GetPointAtEnd.Subtract(CurrentBeam.GetPointAtStart)

		End If

		Return ReturnVector

	End Function

	''' <summary>
	''' Will return the closest endpoint of the beam to the reference.
	''' </summary>
	''' <param name="CurrentBeam">The beam object to use.</param>
	''' <param name="RefPoint">The point to check the distance to.</param>
	''' <param name="ReturnEnd">The end that was closest passed back as an enumeration.</param>
	''' <returns>The endpoint of the beam that is closest to the reference point.</returns>
	Public Function GetCloesetEndPoint(CurrentBeam As StraightBeam, RefPoint As Point3d, ByRef ReturnEnd As Beam.eEnd) As Point3d

		Dim ReturnPoint As Point3d = Nothing

		Dim EndPntDist As Double = CurrentBeam.GetPointAtEnd.DistanceTo(RefPoint)
		Dim StartPntDist As Double = CurrentBeam.GetPointAtStart.DistanceTo(RefPoint)

		' Equal distances return the start and kStart.
		If EndPntDist < StartPntDist Then

			ReturnPoint = CurrentBeam.GetPointAtEnd()
			ReturnEnd = Beam.eEnd.kEnd

		Else

			ReturnPoint = CurrentBeam.GetPointAtStart
			ReturnEnd = Beam.eEnd.kStart

		End If

		Return ReturnPoint

	End Function

	''' <summary>
	''' MinDistance is an upper bound that a point must be strictly below, and it is lowered as
	''' closer points are found. A seed of 0 always returns Nothing, as does an empty list.
	''' </summary>
	Public Function GetPointClosestFromPlane(TestPoints As List(Of Point3d), TestPlane As Plane, ByRef MinDistance As Double) As Point3d

		Dim ClosestPoint As Point3d = Nothing

		For Each CloudPoint In TestPoints

			Dim ProjectedPoint As Point3d = CloudPoint.OrthoProject(TestPlane)

			If Not IsNothing(ProjectedPoint) Then

				Dim Distance As Double = CloudPoint.DistanceTo(ProjectedPoint)

				If Distance < MinDistance Then

					MinDistance = Distance
					ClosestPoint = New Point3d(CloudPoint)

				End If

			End If

		Next

		Return ClosestPoint

	End Function

	Public Function GetMidPointBetween(ByVal OriginPoint As Point3d, ByVal SecondPoint As Point3d) As Point3d

		Dim newPoint As New Point3d()

		Dim FudgeVec As Vector3d = SecondPoint.Subtract(OriginPoint)

		FudgeVec.Normalize()

		' The result is half the distance along the unit direction: (0,0,0) and (4,0,0) give
		' (2,0,0).
		Return OriginPoint + ((OriginPoint.DistanceTo(SecondPoint) / 2) * FudgeVec)

	End Function

	''' <summary>
	''' Will return one of the three component vectors of a give matrix.
	''' There is no checking to ensure that a matrix is valid.
	''' </summary>
	''' <param name="passedMatrix">Matrix to check.</param>
	''' <param name="WhichComponent">Component to extract.</param>
	''' <returns>The component vector that was requested or nothing if an invalid option is passed.</returns>
	Public Function GetMatrixComponent(passedMatrix As Matrix3d, WhichComponent As Geometry.norvalin_eMatrixVectors) As Vector3d

		Dim OriginPoint As Point3d = New Point3d
		Dim X_Vector As Vector3d = New Vector3d
		Dim Y_Vector As Vector3d = New Vector3d
		Dim Z_Vector As Vector3d = New Vector3d

		passedMatrix.GetCoordSystem(OriginPoint, X_Vector, Y_Vector, Z_Vector)

		' Every call unpacks the whole coordinate system; values outside 1 to 3 return Nothing.
		Select Case WhichComponent

			Case norvalin_eMatrixVectors.norvalin_XVector
				Return X_Vector
			Case norvalin_eMatrixVectors.norvalin_YVector
				Return Y_Vector
			Case norvalin_eMatrixVectors.norvalin_ZVector
				Return Z_Vector
			Case Else
				Return Nothing
		End Select

	End Function

	''' <summary>
	''' Gets the reference origin of the passed matrix.
	''' </summary>
	''' <param name="passedMatrix">Matrix to get origin from.</param>
	''' <returns>A point representing the origin of the matrix passed.</returns>
	Public Function GetMatrixOrigin(passedMatrix As Matrix3d) As Point3d

		Dim OriginPoint As Point3d = New Point3d
		Dim X_Vector As Vector3d = New Vector3d
		Dim Y_Vector As Vector3d = New Vector3d
		Dim Z_Vector As Vector3d = New Vector3d

		passedMatrix.GetCoordSystem(OriginPoint, X_Vector, Y_Vector, Z_Vector)

		Return OriginPoint

	End Function

	''' <summary>
	''' Will check to ensure that both beams are parallel to each other.
	''' </summary>
	''' <param name="PassedBeam">Beam that is the current beam being evaluated.</param>
	''' <param name="SecondBeam">Next Beam that must be in alignment with the first beam.</param>
	''' <returns>True if the beams are alinged in the same axis.  False if they are not.</returns>
	''' <remarks>Will return true if the two beams are parallel.</remarks>
	Public Function CheckBeamAlignByAxis(PassedBeam As Beam, SecondBeam As Beam) As Boolean

		Dim ReturnBool As Boolean = False

		' Only directions are compared, so parallel beams pass at any offset and of any length.
		Dim FirstBeamVector As Vector3d = PassedBeam.GetPointAtEnd().Subtract(PassedBeam.GetPointAtStart)
		Dim SecondBeamVector As Vector3d = SecondBeam.GetPointAtEnd().Subtract(SecondBeam.GetPointAtStart)

		If FirstBeamVector.IsParallelTo(SecondBeamVector) Then

			ReturnBool = True

		End If

		Return ReturnBool

	End Function

	''' <summary>
	''' Will return an inverted vector of the passed value.
	''' </summary>
	''' <param name="RefVector">The vector to get the inverse of.</param>
	''' <returns>The inverted vector specified.</returns>
	Public Function GetVectorInverse(RefVector As Vector3d, Optional Normalise As Boolean = False) As Vector3d

		Dim InvertedVector As Vector3d = New Vector3d(RefVector)

		InvertedVector.Negate()

		If Normalise Then

			InvertedVector.Normalize()

		End If

		Return InvertedVector

	End Function

	''' <summary>
	''' Gets a vector between two points.
	''' </summary>
	''' <param name="SP">Starting point.</param>
	''' <param name="EP">End point.</param>
	Public Function GetVectorBetweenPoints(ByVal SP As Point3d, ByVal EP As Point3d) As Vector3d

		Dim AllGood As Boolean = True

		Dim ReturnVector As Vector3d = Nothing

		If SP = Nothing Then AllGood = False

		If EP = Nothing Then AllGood = False

		If AllGood = True Then

			'Create a vector going from the start point to the end point.

			ReturnVector = EP.Subtract(SP)

		End If

		Return ReturnVector

	End Function

	''' <summary>
	''' Will return one of the beam planes desired as a plane object.
	''' </summary>
	''' <param name="passedBeam">The beam to check the planes of.</param>
	''' <param name="WhichPlane">The plane to return.</param>
	''' <returns>Null if a valid option is not chosen or the web or flange plane.</returns>
	Public Function GetPlaneFromBeam(passedBeam As Beam, WhichPlane As Geometry.norvalin_eBeamPlanes) As Plane

		Dim ReturnPlane As Plane = Nothing

		Select Case WhichPlane

			Case norvalin_eBeamPlanes.norvalin_BeamWeb

				' The web plane passes through the beam CS origin, with the CS Y axis as its
				' normal.
				ReturnPlane = New Plane(GetMatrixOrigin(passedBeam.CS), GetMatrixComponent(passedBeam.CS, norvalin_eMatrixVectors.norvalin_YVector))

			Case norvalin_eBeamPlanes.norvalin_BeamFlange

				' The flange plane passes through the same origin, with the CS Z axis as its
				' normal.
				ReturnPlane = New Plane(GetMatrixOrigin(passedBeam.CS), GetMatrixComponent(passedBeam.CS, norvalin_eMatrixVectors.norvalin_ZVector))

		End Select

		Return ReturnPlane

	End Function

	''' <summary>
	''' Gets the line perpendicular to the bisection of an intersecting beam point.
	''' </summary>
	''' <param name="IntersectingPoint">Point where the current beam ingerscts with the end of the second beam.</param>
	''' <param name="PointOnCurrentObject">Start point of the object you are endcoing or adding end code to.</param>
	''' <param name="PointOnNextObject">Point where the current object interescects with the next object.</param>
	Public Function GetBisectingPerpendicularVector(IntersectingPoint As Point3d, PointOnCurrentObject As Point3d, PointOnNextObject As Point3d) As Vector3d

		'Get the vectors of the two lines

		Dim FirstBisectingVector As Vector3d = PointOnCurrentObject.Subtract(IntersectingPoint)

		Dim SecondBisectingVector As Vector3d = PointOnNextObject.Subtract(IntersectingPoint)

		'Get a point 10 model units along the vector.

		Dim PointOnFirstVector As Point3d = GetPointInDirection(IntersectingPoint, FirstBisectingVector, 10)
		Dim PointOnSecondVector As Point3d = GetPointInDirection(IntersectingPoint, SecondBisectingVector, 10)

		'Get the middle of the two points gotten above

		Dim MidPoint As Point3d = GetMidPointBetween(PointOnFirstVector, PointOnSecondVector)

		'Get the vector from the SECOND point to the MIDDLE.

		Dim ReturnVector As Vector3d = PointOnSecondVector.Subtract(MidPoint).Normalize()

		Return ReturnVector


	End Function

	Public Function GetPointOnCentreOfplaneIntersection(TestPoint As Point3d, MyPlaneY As Plane, MyPlaneZ As Plane) As Point3d

		' The result lies on both planes only when the planes are perpendicular to each other.
		GetPointOnCentreOfplaneIntersection = TestPoint.OrthoProject(MyPlaneY).OrthoProject(MyPlaneZ)

	End Function

	''' <summary>
	''' Up to seven planes are appended, without clearing the list first, in this order: web centre,
	''' gauge offset on each side, offset from each web face, top, bottom. Nothing is added if the
	''' web ray misses. If only the top ray misses, five planes stay in the list and False is
	''' returned.
	''' </summary>
	Public Function GetPlanes(PassedObject As Beam, ByRef ThreePlaneList As List(Of Plane), OffsetFromWeb As Double, BeamGaugeOffset As Double) As Boolean

		Dim BeamCenterpoint As Point3d = PassedObject.CenterPoint

		Dim NodeStartPoint As Point3d = PassedObject.GetPointAtStart()
		Dim NodeEndPoint As Point3d = PassedObject.GetPointAtEnd()

		Dim MyExtents As Extents = PassedObject.GeomExtents

		' The rays start at the centre of the beam's bounding box.
		Dim MidPointOfBeam As Point3d = GetMidPointBetween(MyExtents.MinPoint, MyExtents.MaxPoint)

		Dim Success As Boolean = False

		Dim RayVector As New Vector3d(0, 0, 1)
		Dim MySplitVector As New Vector3d()

		Dim BeamVector As Vector3d = NodeEndPoint.Subtract(NodeStartPoint)
		' This vector is horizontal and square to the beam; a beam along +X gives (0,-1,0). A beam
		' along world Z gives a zero vector here.
		Dim BeamYVector As Vector3d = BeamVector.CrossProduct(RayVector)

		' This vector is square to the beam, in the vertical plane through it. For a beam along +X
		' it is (0,0,-1), so the ray runs downward. The sign does not matter because the highest
		' and lowest Z hits are used below.
		RayVector = BeamVector.CrossProduct(BeamYVector)

		'Setup Ray intersection to check the web
		Dim MyWebAndFlangeRay As New IntersectionRay(PassedObject, Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.kDetailed)
		MyWebAndFlangeRay.SetTolerance(1000, 1000)
		Dim Number As Integer = 0

		' The web ray crosses the beam at mid-extent. Its first and last hits become the two web
		' faces that the offset planes start from.
		If MyWebAndFlangeRay.IntersectWith(MidPointOfBeam, BeamYVector, Number) = True Then

			'draw a plane down the center of the web for use later.
			ThreePlaneList.Add(New Plane(GetPointInDirection(NodeStartPoint, BeamYVector, 0), BeamYVector))

			'Draw a plane down each flange for insertion
			ThreePlaneList.Add(New Plane(GetPointInDirection(NodeStartPoint, BeamYVector, BeamGaugeOffset), BeamYVector))
			ThreePlaneList.Add(New Plane(GetPointInDirection(NodeStartPoint, GetVectorInverse(BeamYVector), BeamGaugeOffset), GetVectorInverse(BeamYVector)))

			'Draw plane on both sides of the web for insertion
			ThreePlaneList.Add(New Plane(GetPointInDirection(MyWebAndFlangeRay.GetFirst, BeamYVector, OffsetFromWeb), BeamYVector))
			ThreePlaneList.Add(New Plane(GetPointInDirection(MyWebAndFlangeRay.GetLast, GetVectorInverse(BeamYVector), OffsetFromWeb), GetVectorInverse(BeamYVector)))

			'Draw the layout plane at the top of the beam
			Dim MyTopFlangeRay As New IntersectionRay(PassedObject, Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.kNormal)

			If MyTopFlangeRay.IntersectWith(MidPointOfBeam, RayVector, Number) = True Then

				' The top and bottom planes share RayVector as their normal.
				ThreePlaneList.Add(New Plane(MyTopFlangeRay.GetHighestZPoint, RayVector))
				ThreePlaneList.Add(New Plane(MyTopFlangeRay.GetLowestZPoint, RayVector))

				Success = True

			End If

		End If

		Return Success

	End Function

End Module
