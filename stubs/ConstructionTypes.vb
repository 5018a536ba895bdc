' Stand-in of what the host (Advance Steel) hands a connection rule, which no registry serves: the
' interfaces the rule works through and plain classes of the joint, picking UI, filer and property
' sheet builder for the example and the tests.
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess

Namespace Autodesk.AdvanceSteel.DotNetRoots.Units

    Public Class Unit
        Public Enum eUnitType
            kAutomatic
        End Enum
    End Class

End Namespace

Namespace Autodesk.AdvanceSteel.ConstructionTypes

    Public Interface IRule
        Property JointId As ObjectId
        Sub Query(UI As IUI)
        Sub Save(Filer As IFiler)
        Sub Load(Filer As IFiler)
        Sub GetRulePages(Builder As IRuleUIBuilder)
        Sub CreateObjects()
    End Interface

    Public Enum eUIErrorCodes
        eNoObjectSelected = 1
        eNoAcceptableObjectSelected = 2
    End Enum

    Public Interface IUI
        Function SelectObjects(promptId As Integer, ByRef errorCode As eUIErrorCodes) As FilerObject()
    End Interface

    Public Interface IJoint
        ReadOnly Property InputObjects As IEnumerable(Of FilerObject)
        Sub SetInputObjects(objects() As FilerObject, flags() As Integer)
        Sub SetCreatedObjects(objects As List(Of CreatedObjectInformation), replace As Boolean)
    End Interface

    Public Interface IFiler
        Sub WriteVersion(version As Integer)
        Function ReadVersion() As Integer
        Sub WriteItem(value As Object, name As String)
        Function ReadItem(name As String) As Object
    End Interface

    Public Interface IRuleUIBuilder
        Enum eSheetDimension
            eAuto
        End Enum

        Property SheetPromptId As Integer
        Property FirstPageBitmapIdx As Integer
        Property SheetDimension As eSheetDimension
        Function BuildRulePage(titleId As Integer, parentPage As Integer, bitmapId As Integer) As Integer
        Sub AddSelectorCustom(page As Integer, label As String, key As String, tableName As String)
        Sub AddCheckBox(page As Integer, label As String, key As String)
        Sub AddBoltSelector(page As Integer, label As String, typeKey As String, gradeKey As String, diameterKey As String, setKey As String)
        Sub AddTextBox(page As Integer, label As String, key As String, valueType As Type, unit As DotNetRoots.Units.Unit.eUnitType)
    End Interface

    Public Class AtomicElement
        Public Enum eAssemblyLocation
            kInShop
        End Enum
    End Class

    Public Class CreatedObjectInformation
        Public CreatedObject As FilerObject
        Public JointTransferId As String
        Public Attributes() As Modelling.eObjectsAttribute
    End Class

    Public Class PassiveConstructionObject
    End Class

    Public Class ConnectionConstructionObject
        Inherits PassiveConstructionObject

        Public ReadOnly Drivers As New List(Of ObjectId)

        ''' <summary>The host recomputes the object from its drivers; the stand-in keeps no such state.</summary>
        Public Sub Update()
        End Sub
    End Class

    ''' <summary>The joint as the host keeps it in its database.</summary>
    Public Class Joint
        Inherits FilerObject
        Implements IJoint

        Private m_inputs() As FilerObject = {}
        Public CreatedObjects As New List(Of CreatedObjectInformation)

        Public ReadOnly Property InputObjects As IEnumerable(Of FilerObject) Implements IJoint.InputObjects
            Get
                Return m_inputs
            End Get
        End Property

        Public Sub SetInputObjects(objects() As FilerObject, flags() As Integer) Implements IJoint.SetInputObjects
            m_inputs = objects.ToArray()
        End Sub

        Public Sub SetCreatedObjects(objects As List(Of CreatedObjectInformation), replace As Boolean) Implements IJoint.SetCreatedObjects
            If replace Then CreatedObjects.Clear()
            CreatedObjects.AddRange(objects)
        End Sub
    End Class

    ''' <summary>Answers each pick with the next one queued; an empty pick selects nothing.</summary>
    Public Class PickUI
        Implements IUI

        Private ReadOnly m_picks As New Queue(Of FilerObject())

        Public Sub New(ParamArray picks()() As FilerObject)
            For Each pick In picks
                m_picks.Enqueue(pick)
            Next
        End Sub

        Public Function SelectObjects(promptId As Integer, ByRef errorCode As eUIErrorCodes) As FilerObject() Implements IUI.SelectObjects
            Console.WriteLine(AstCrtlDb.Instance.readUPS_PRP(promptId))
            Dim pick() As FilerObject = If(m_picks.Count > 0, m_picks.Dequeue(), {})
            If pick.Length = 0 Then errorCode = eUIErrorCodes.eNoObjectSelected
            Return pick
        End Function
    End Class

    ''' <summary>Keeps the items by name, and the version.</summary>
    Public Class Filer
        Implements IFiler

        Public Version As Integer
        Public ReadOnly Items As New Dictionary(Of String, Object)

        Public Sub WriteVersion(version As Integer) Implements IFiler.WriteVersion
            Me.Version = version
        End Sub

        Public Function ReadVersion() As Integer Implements IFiler.ReadVersion
            Return Version
        End Function

        Public Sub WriteItem(value As Object, name As String) Implements IFiler.WriteItem
            Items(name) = value
        End Sub

        Public Function ReadItem(name As String) As Object Implements IFiler.ReadItem
            Return Items(name)
        End Function
    End Class

    ''' <summary>A control on a page of the property sheet and the items it is bound to.</summary>
    Public Class RuleControl
        Public Label As String
        Public Keys() As String
    End Class

    ''' <summary>Records the pages of the property sheet and their controls.</summary>
    Public Class RuleUIBuilder
        Implements IRuleUIBuilder

        Public ReadOnly PageTitleIds As New List(Of Integer)
        Public ReadOnly Pages As New List(Of List(Of RuleControl))

        Public Property SheetPromptId As Integer Implements IRuleUIBuilder.SheetPromptId
        Public Property FirstPageBitmapIdx As Integer Implements IRuleUIBuilder.FirstPageBitmapIdx
        Public Property SheetDimension As IRuleUIBuilder.eSheetDimension Implements IRuleUIBuilder.SheetDimension

        Public Function BuildRulePage(titleId As Integer, parentPage As Integer, bitmapId As Integer) As Integer Implements IRuleUIBuilder.BuildRulePage
            PageTitleIds.Add(titleId)
            Pages.Add(New List(Of RuleControl))
            Return Pages.Count - 1
        End Function

        Private Sub AddControl(page As Integer, label As String, ParamArray keys() As String)
            Pages(page).Add(New RuleControl With {.Label = label, .Keys = keys})
        End Sub

        Public Sub AddSelectorCustom(page As Integer, label As String, key As String, tableName As String) Implements IRuleUIBuilder.AddSelectorCustom
            AddControl(page, label, key)
        End Sub

        Public Sub AddCheckBox(page As Integer, label As String, key As String) Implements IRuleUIBuilder.AddCheckBox
            AddControl(page, label, key)
        End Sub

        Public Sub AddBoltSelector(page As Integer, label As String, typeKey As String, gradeKey As String, diameterKey As String, setKey As String) Implements IRuleUIBuilder.AddBoltSelector
            AddControl(page, label, typeKey, gradeKey, diameterKey, setKey)
        End Sub

        Public Sub AddTextBox(page As Integer, label As String, key As String, valueType As Type, unit As DotNetRoots.Units.Unit.eUnitType) Implements IRuleUIBuilder.AddTextBox
            AddControl(page, label, key)
        End Sub
    End Class

End Namespace
