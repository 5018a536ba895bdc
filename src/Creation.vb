' Places welds and bolt patterns between existing model objects. Each new object goes to
' FinalizeObjectAsCreatedObjectInformaiton, together with the caller's list and a running number
' passed by reference. Each weld joins two objects. A bolt pattern is written to the database
' first. Then it gets its layout, is connected to the parts and gets a hole definition, and the
' connection object driven by the first part is refreshed.
Imports ANZPurlinAcc.Geometry
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling

Module Creation

	Public Sub CreateWeldAt(ByRef CreatedEntityCollection As List(Of CreatedObjectInformation), WeldType As Integer, WeldSize As Double, WeldObjectOne As FilerObject, WeldObjectTwo As FilerObject, WeldPoint As Point3d, WeldXVector As Vector3d, WeldYVector As Vector3d, ByRef WeldNo As Integer)

		Dim weldItem As New WeldPoint(WeldPoint, WeldXVector, WeldYVector)

		If Not IsNothing(weldItem) Then
			weldItem.Role = "Weld"

			' Only the upper seam is given a type here.
			weldItem.SetWeldType(WeldPattern.eSeamPosition.kUpperSeam, WeldType)

			weldItem.Thickness = WeldSize
			' Holds the two joined objects in the order they were passed.
			Dim NewFilerArray(1) As FilerObject

			NewFilerArray(0) = WeldObjectOne
			NewFilerArray(1) = WeldObjectTwo

			FinalizeObjectAsCreatedObjectInformaiton(weldItem, CreatedEntityCollection, "Weld", WeldNo, NewFilerArray)

		End If

	End Sub

	Public Sub CreateBoltAt(ByRef CreatedEntityCollection As List(Of CreatedObjectInformation), BoltInsertPoint As Point3d, BoltXVector As Vector3d, BoltYVector As Vector3d, BoltAssembly As String, BoltSet As String, BoltMaterial As String, Diameter As Double, HoleTolerance As Double, BoltYCenter As Double, EdgeSlotLength As Double, ConnectionObjects As List(Of FilerObject), ByRef BoltNo As Integer)

		Dim NewBoltPattern As New InfinitMidScrewBoltPattern(BoltInsertPoint, BoltXVector, BoltYVector)

		If Not IsNothing(NewBoltPattern) Then

			NewBoltPattern.WriteToDb()
			' One column and two rows give two bolts along the pattern's Y axis, spaced by
			' BoltYCenter. For example, a value of 60 puts them 60 units apart.
			NewBoltPattern.Nx = 1
			NewBoltPattern.Ny = 2
			NewBoltPattern.Dy = BoltYCenter

			NewBoltPattern.Standard = BoltAssembly
			NewBoltPattern.BoltAssembly = BoltSet
			NewBoltPattern.Grade = BoltMaterial
			NewBoltPattern.ScrewDiameter = Diameter
			NewBoltPattern.HoleTolerance = HoleTolerance

			Dim NewHoleDef As New HoleDefinition()

			NewHoleDef.ChangedByUser = 1
			NewHoleDef.ConnElemIndex = 0

			' A slot length of zero or less leaves the hole type unset. Only a positive length
			' makes a slot along the pattern's X axis.
			If EdgeSlotLength > 0.0 Then
				NewHoleDef.HoleType = Autodesk.AdvanceSteel.Contours.Hole.eHoleType.kSlottedHole
				NewHoleDef.SlotLength = EdgeSlotLength
				NewHoleDef.Direction = Autodesk.AdvanceSteel.Contours.Hole.eSlottedHoleOrientation.kXAxis
			End If

			NewHoleDef.HoleDiameter = Diameter
			NewHoleDef.Alpha_e = HoleTolerance
			NewHoleDef.HoleTolerance = HoleTolerance

			NewBoltPattern.Connect(ConnectionObjects.ToArray(), AtomicElement.eAssemblyLocation.kInShop)

			NewBoltPattern.SetHoleDefinition(0, NewHoleDef)

			FinalizeObjectAsCreatedObjectInformaiton(NewBoltPattern, CreatedEntityCollection, "Bolt", BoltNo)

		End If

		Dim BoltConnElem As Autodesk.AdvanceSteel.Connection.Connection = NewBoltPattern.GetConnection()

		If Not IsNothing(BoltConnElem) Then

			For bolt As Integer = 0 To BoltConnElem.NumberOfDrivenConObj - 1

				Dim DriveObject As PassiveConstructionObject = BoltConnElem.GetDrivenConObj(bolt)

				' This is an exact type comparison, so subclasses of ConnectionConstructionObject
				' are skipped.
				If DriveObject.GetType() Is GetType(ConnectionConstructionObject) Then

					Dim drivenConnection As ConnectionConstructionObject = DriveObject

					' Only the first driven connection whose drivers include the first connection
					' object is updated. The loop then stops.
					If drivenConnection.Drivers.Contains(ConnectionObjects(0).GetObjectId) Then

						drivenConnection.Update()

						Exit For

					End If

				End If

			Next

		End If

	End Sub

End Module
