' Stand-in of the host's settings, rule tables and string table (Advance Steel), which no registry
' serves. Tables and strings are read from the folder that the environment variable DataPath names.
Imports System.IO

Namespace Autodesk.AdvanceSteel.ASSettings

    Public Class ASSettingsHandler
        Public Shared ReadOnly Instance As New ASSettingsHandler

        ''' <summary>The environment variable called name, else the default; the key is not read.</summary>
        Public Function GetValue(key As String, name As String, defaultValue As Object) As Object
            Dim value As String = Environment.GetEnvironmentVariable(name)
            Return If(value Is Nothing, defaultValue, value)
        End Function
    End Class

    ''' <summary>The host's own defaults, name=value lines in AstorSettings.txt beside this assembly.</summary>
    Public Class AstorSettings
        Public Shared ReadOnly Instance As New AstorSettings
        Private ReadOnly m_values As New Dictionary(Of String, String)

        Private Sub New()
            Dim file As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(AstorSettings).Assembly.CodeBase).LocalPath), "AstorSettings.txt")
            For Each line As String In IO.File.ReadAllLines(file)
                Dim parts() As String = line.Split("="c)
                If parts.Length = 2 Then m_values(parts(0).Trim()) = parts(1).Trim()
            Next
        End Sub

        Public Function GetDefaultString(name As String) As String
            Return m_values(name)
        End Function

        Public Function GetDefaultDouble(name As String) As Double
            Return Double.Parse(m_values(name), Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace

Namespace Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess

    Friend Module DataFiles
        ''' <summary>The path of a file in the DataPath folder.</summary>
        Function DataFile(name As String) As String
            Return Path.Combine(CStr(ASSettings.ASSettingsHandler.Instance.GetValue("", "DataPath", "")), name)
        End Function

        ''' <summary>A DataTable XML file with its schema.</summary>
        Function ReadTableFile(file As String) As DataTable
            Dim table As New DataTable()
            table.ReadXml(file)
            Return table
        End Function
    End Module

    ''' <summary>The rule tables: DataTable XML files in DataPath\AstorRules.</summary>
    Public Class AstorRules
        Public Shared ReadOnly Instance As New AstorRules

        Private Shared Function TableFile(name As String) As String
            Return DataFile(Path.Combine("AstorRules", name & ".xml"))
        End Function

        Public Function TableExist(name As String) As Boolean
            Return File.Exists(TableFile(name))
        End Function

        Public Function ReadTable(name As String) As DataTable
            Return ReadTableFile(TableFile(name))
        End Function
    End Class

    ''' <summary>The host's string table: the rows (Id, Text) of DataPath\Strings.xml; an unknown id reads empty.</summary>
    Public Class AstCrtlDb
        Public Shared ReadOnly Instance As New AstCrtlDb

        Public Function readUPS_PRP(id As Integer) As String
            Dim file As String = DataFile("Strings.xml")
            If Not IO.File.Exists(file) Then Return ""
            Dim rows() As DataRow = ReadTableFile(file).Select("Id = " & id)
            Return If(rows.Length > 0, CStr(rows(0)("Text")), "")
        End Function

        Public Function readGUI_PRP(id As Integer) As String
            Return readUPS_PRP(id)
        End Function
    End Class

End Namespace
