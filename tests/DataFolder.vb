Imports System.IO

' The tests share the host's process-wide database and the DataPath variable, so they run one by one.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Module DataFolder

    ''' <summary>
    ''' The DataPath folder that ships with the plug-in.
    ''' </summary>
    Public ReadOnly ShippedData As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "data"))

    ''' <summary>
    ''' A table whose columns take the types of the first row's values.
    ''' </summary>
    Function NewTable(name As String, columns() As String, ParamArray rows()() As Object) As DataTable
        Dim table As New DataTable(name)
        For i As Integer = 0 To columns.Length - 1
            table.Columns.Add(columns(i), rows(0)(i).GetType())
        Next
        For Each row In rows
            table.Rows.Add(row)
        Next
        Return table
    End Function

    ''' <summary>
    ''' Points DataPath at a new folder that holds these rule tables and the shipped strings.
    ''' </summary>
    Sub UseTables(ParamArray tables() As DataTable)
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(folder, "AstorRules"))
        File.Copy(Path.Combine(ShippedData, "Strings.xml"), Path.Combine(folder, "Strings.xml"))
        For Each table In tables
            table.WriteXml(Path.Combine(folder, "AstorRules", table.TableName & ".xml"), XmlWriteMode.WriteSchema)
        Next
        Environment.SetEnvironmentVariable("DataPath", folder)
    End Sub

End Module
