' Joins the format, the handler and an EDD the way the host does, for the tests.
Imports System.Data
Imports System.IO
Imports EarthSoft.EDP

Friend Class Host
    Public ReadOnly Efd As EddFormatDefinition
    Public ReadOnly Handler As New OBBELIAHandler

    Public Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>The format with its package's reference values, the handler attached and its data handlers added.</summary>
    Public Sub New(Optional referenceValues As String = Nothing, Optional connection As EarthSoft.Common.Data.Connection = Nothing)
        Efd = New EddFormatDefinition(Path.Combine(Folder, "OBBELIA.xsd"))
        If referenceValues IsNot Nothing Then
            Dim file As String = Path.GetTempFileName
            System.IO.File.WriteAllText(file, "<package>" & referenceValues & "</package>")
            Efd.package.LoadReferenceValues(file)
        End If
        Efd.package.Connection = connection
        Efd.Attach(Handler)
        Handler.AddDataHandlers(Efd)
    End Sub

    ''' <summary>Opens sections given as tab-delimited text, one file each, as the host opens an EDD.</summary>
    Public Function Open(section As String, ParamArray lines() As String) As DataTable
        Dim file As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString & ".txt")
        System.IO.File.WriteAllLines(file, lines)
        Handler.Open(file, Efd, section)
        Return Efd.Tables(section)
    End Function

    ''' <summary>A row of a section from its named values; the other columns are empty.</summary>
    Public Shared Function Line(table As DataTable, ParamArray pairs() As String) As String
        Dim values(table.Columns.Count - 1) As String
        For i As Integer = 0 To values.Length - 1
            values(i) = ""
        Next
        For i As Integer = 0 To pairs.Length - 1 Step 2
            values(table.Columns(pairs(i)).Ordinal) = pairs(i + 1)
        Next
        Return String.Join(vbTab, values)
    End Function

    Public Function Line(section As String, ParamArray pairs() As String) As String
        Return Line(Efd.Tables(section), pairs)
    End Function

    ''' <summary>A user's edit: values set in the row, then the row committed.</summary>
    Public Shared Sub Edit(row As DataRow, ParamArray pairs() As String)
        row.BeginEdit()
        For i As Integer = 0 To pairs.Length - 1 Step 2
            row(pairs(i)) = If(pairs(i + 1) Is Nothing, CObj(DBNull.Value), pairs(i + 1))
        Next
        row.EndEdit()
    End Sub

    ''' <summary>Opens one row of a section and returns it.</summary>
    Public Function Row(section As String, ParamArray pairs() As String) As DataRow
        Dim table = Open(section, Line(section, pairs))
        Return table.Rows(table.Rows.Count - 1)
    End Function

    Public Shared Function Codes(row As DataRow, Optional column As String = Nothing) As EddErrors()
        Return EddError.Codes(If(column Is Nothing, row.RowError, row.GetColumnError(column)))
    End Function
End Class
