' Stand-in of AutoCAD, the program that hosts Advance Steel, which no registry serves: one document
' whose drawing database keeps its blocks and entities in memory, and an editor that writes to the
' console. A drawing file is not read: inserting one makes an empty block named after it.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    Public Structure Vector3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    Public Class Editor
        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class Document
        Public ReadOnly Editor As New EditorInput.Editor
        Public ReadOnly Database As New Database(True, False)
    End Class

    Public Class DocumentCollection
        Public ReadOnly MdiActiveDocument As New Document
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    Public Class Application
        Public Shared ReadOnly DocumentManager As New DocumentCollection
        Public Shared ReadOnly SystemVariables As New Dictionary(Of String, Object)

        ''' <summary>The value set in SystemVariables, or Nothing.</summary>
        Public Shared Function GetSystemVariable(name As String) As Object
            Return If(SystemVariables.ContainsKey(name), SystemVariables(name), Nothing)
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Class DBObject
        Implements IDisposable

        Public ObjectId As ObjectId

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>An id in the drawing databases; Null is the id of nothing.</summary>
    Public Structure ObjectId
        Private Shared ReadOnly Objects As New Dictionary(Of IntPtr, Tuple(Of Database, DBObject))
        Public Shared ReadOnly Null As ObjectId
        Public ReadOnly OldId As IntPtr

        Public Sub New(oldId As IntPtr)
            Me.OldId = oldId
        End Sub

        Friend Shared Function Add(owner As Database, entry As DBObject) As ObjectId
            entry.ObjectId = New ObjectId(New IntPtr(Objects.Count + 1))
            Objects.Add(entry.ObjectId.OldId, Tuple.Create(owner, entry))
            Return entry.ObjectId
        End Function

        Public ReadOnly Property Database As Database
            Get
                Return Objects(OldId).Item1
            End Get
        End Property

        ''' <summary>
        ''' The mode is ignored and no transaction is needed in this stub, unlike AutoCAD, whose
        ''' GetObject opens the object in that mode and throws when no transaction is active.
        ''' </summary>
        Public Function GetObject(mode As OpenMode) As DBObject
            Return Objects(OldId).Item2
        End Function

        Public Function Open(mode As OpenMode) As DBObject
            Return GetObject(mode)
        End Function
    End Structure

    Public Class Entity
        Inherits DBObject
    End Class

    Public Class Line
        Inherits Entity

        Public ReadOnly StartPoint As Geometry.Point3d
        Public ReadOnly EndPoint As Geometry.Point3d

        Public Sub New(startPoint As Geometry.Point3d, endPoint As Geometry.Point3d)
            Me.StartPoint = startPoint
            Me.EndPoint = endPoint
        End Sub
    End Class

    Public Class Circle
        Inherits Entity

        Public ReadOnly Center As Geometry.Point3d
        Public ReadOnly Normal As Geometry.Vector3d
        Public ReadOnly Radius As Double

        Public Sub New(center As Geometry.Point3d, normal As Geometry.Vector3d, radius As Double)
            Me.Center = center
            Me.Normal = normal
            Me.Radius = radius
        End Sub
    End Class

    Public Class BlockTableRecord
        Inherits DBObject

        Public Const ModelSpace As String = "*Model_Space"
        Public ReadOnly Name As String
        Public ReadOnly Entities As New List(Of Entity)

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public Function AppendEntity(entry As Entity) As ObjectId
            Entities.Add(entry)
            Return ObjectId.Add(ObjectId.Database, entry)
        End Function
    End Class

    Public Class BlockTable
        Inherits DBObject

        Private ReadOnly m_records As New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)

        Public Function Has(name As String) As Boolean
            Return m_records.ContainsKey(name)
        End Function

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Return m_records(name)
            End Get
        End Property

        Friend Function Add(owner As Database, name As String) As ObjectId
            m_records(name) = ObjectId.Add(owner, New BlockTableRecord(name))
            Return m_records(name)
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable

        ''' <summary>
        ''' Does nothing in this stub. In AutoCAD it adds the new object to the transaction, which
        ''' then closes the object when the transaction ends.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(entry As DBObject, add As Boolean)
        End Sub

        Public Sub Commit()
        End Sub

        ''' <summary>
        ''' Commit and Dispose do nothing in this stub, so every change stands at once. In AutoCAD,
        ''' disposing a transaction without Commit undoes its changes.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    ''' <summary>A drawing: its block table, with model space, and its insertion units.</summary>
    Public Class Database
        Implements IDisposable

        Public ReadOnly BlockTableId As ObjectId
        Public ReadOnly TransactionManager As New TransactionManager
        Public Property Insunits As Integer

        ''' <summary>
        ''' Both arguments are ignored, and a block table with model space is always made. AutoCAD
        ''' builds a database with no default objects when buildDefaultDrawing is false.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            BlockTableId = ObjectId.Add(Me, New BlockTable)
            BlockTable.Add(Me, BlockTableRecord.ModelSpace)
        End Sub

        Private ReadOnly Property BlockTable As BlockTable
            Get
                Return BlockTableId.GetObject(OpenMode.ForRead)
            End Get
        End Property

        ''' <summary>Takes the drawing file; its contents are not read.</summary>
        Public Sub ReadDwgFile(fileName As String, share As IO.FileShare, allowCpConversion As Boolean, password As String)
            If Not IO.File.Exists(fileName) Then Throw New IO.FileNotFoundException(fileName)
        End Sub

        Public Sub CloseInput(closeFile As Boolean)
        End Sub

        ''' <summary>Makes a block of that name from the drawing and returns its id.</summary>
        Public Function Insert(blockName As String, source As Database, preserveSource As Boolean) As ObjectId
            Return BlockTable.Add(Me, blockName)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
