' Stand-in for the host's EDD file loaders (EarthSoft.Common.IO): text, zip, XML, Excel and Access files.
' A row whose first cell starts with the comment indicator loads as a comment row.
Imports System.Collections.Generic
Imports System.Data
Imports System.Diagnostics
Imports System.Linq
Imports System.Text
Imports EarthSoft.EDP

Namespace Common.IO

    Public Class TextFile
        ''' <summary>Loads delimited lines into the section, each value in the section's column order.</summary>
        Public Shared Function LoadFile(file As String, table As EddTable, Optional delimiter As Char = ControlChars.Tab, Optional quote As Char = ControlChars.NullChar) As Boolean
            Return Load(System.IO.File.ReadAllText(file), table, delimiter, quote)
        End Function

        Friend Shared Function Load(text As String, table As EddTable, delimiter As Char, quote As Char) As Boolean
            table.InitializeLoad()
            For Each line As String In text.Split({ControlChars.CrLf, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                AddRow(table, Split(line, delimiter, quote))
            Next
            table.FinalizeLoad()
            Return True
        End Function

        Friend Shared Sub AddRow(table As DataTable, values As IList(Of String))
            Dim row As DataRow = table.NewRow
            For i As Integer = 0 To Math.Min(values.Count, table.Columns.Count) - 1
                If values(i).Length > 0 Then row(i) = values(i)
            Next
            table.Rows.Add(row)
        End Sub

        Friend Shared Function Split(line As String, delimiter As Char, quote As Char) As List(Of String)
            Dim values As New List(Of String), current As New StringBuilder, quoted As Boolean = False
            For i As Integer = 0 To line.Length - 1
                Dim c As Char = line(i)
                If quote <> ControlChars.NullChar AndAlso c = quote Then
                    If quoted AndAlso i + 1 < line.Length AndAlso line(i + 1) = quote Then
                        current.Append(c) : i += 1
                    Else
                        quoted = Not quoted
                    End If
                ElseIf c = delimiter AndAlso Not quoted Then
                    values.Add(current.ToString) : current.Clear()
                Else
                    current.Append(c)
                End If
            Next
            values.Add(current.ToString)
            Return values
        End Function

        ''' <summary>The section as tab-delimited lines, the form LoadFile reads.</summary>
        Public Shared Function Write(table As DataTable) As String
            Dim text As New StringBuilder
            For Each row As DataRow In table.Rows
                text.AppendLine(String.Join(ControlChars.Tab, row.ItemArray.Select(Function(v) v.ToString)))
            Next
            Return text.ToString
        End Function
    End Class

    Public Class ZipFile
        ''' <summary>Loads each entry named after a section (Section.txt), tab-delimited.</summary>
        Public Shared Function LoadFile(file As String, Efd As EddFormatDefinition) As Boolean
            Using zip = System.IO.Compression.ZipFile.OpenRead(file)
                For Each entry In zip.Entries
                    Dim name As String = System.IO.Path.GetFileNameWithoutExtension(entry.Name)
                    If Not Efd.Tables.Contains(name) Then Continue For
                    Using reader As New System.IO.StreamReader(entry.Open)
                        TextFile.Load(reader.ReadToEnd, Efd.GetTable(name), ControlChars.Tab, ControlChars.NullChar)
                    End Using
                Next
            End Using
            Return True
        End Function
    End Class

    Public Class XmlFile
        ''' <summary>Loads an XML file whose elements are named after the sections and their columns.</summary>
        Public Shared Function LoadFile(file As String, Efd As EddFormatDefinition) As Boolean
            Dim data As New DataSet
            data.ReadXml(file, XmlReadMode.InferSchema)
            For Each source As DataTable In data.Tables
                If Efd.Tables.Contains(source.TableName) Then LoadTable(source, Efd.GetTable(source.TableName))
            Next
            Return True
        End Function

        ''' <summary>Copies rows by column name.</summary>
        Friend Shared Sub LoadTable(source As DataTable, table As EddTable)
            table.InitializeLoad()
            For Each sourceRow As DataRow In source.Rows
                Dim row As DataRow = table.NewRow
                For Each col As DataColumn In source.Columns
                    If table.Columns.Contains(col.ColumnName) AndAlso Not sourceRow.IsNull(col) AndAlso sourceRow(col).ToString.Length > 0 Then row(col.ColumnName) = sourceRow(col).ToString
                Next
                table.Rows.Add(row)
            Next
            table.FinalizeLoad()
        End Sub
    End Class

    Public Class ExcelFile
        ''' <summary>Loads each sheet named after a section; its first row holds the column names.</summary>
        Public Shared Function LoadWorkbook(file As String, Efd As EddFormatDefinition) As Boolean
            Using stream = System.IO.File.OpenRead(file), reader = ExcelDataReader.ExcelReaderFactory.CreateReader(stream)
                Do
                    If Efd.Tables.Contains(reader.Name) Then
                        Dim sheet As New DataTable(reader.Name)
                        While reader.Read
                            Dim values = Enumerable.Range(0, reader.FieldCount).Select(Function(i) If(reader.GetValue(i), "").ToString).ToList
                            If sheet.Columns.Count = 0 Then
                                values.ForEach(Sub(v) sheet.Columns.Add(v))
                            Else
                                TextFile.AddRow(sheet, values)
                            End If
                        End While
                        XmlFile.LoadTable(sheet, Efd.GetTable(reader.Name))
                    End If
                Loop While reader.NextResult
            End Using
            Return True
        End Function
    End Class

    Public Class MdbFile
        ''' <summary>Loads each Access table named after a section, through mdbtools' mdb-export.</summary>
        Public Shared Function LoadDatabase(file As String, Efd As EddFormatDefinition) As Boolean
            For Each name As String In Run("mdb-tables", "-1", file).Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                If Not Efd.Tables.Contains(name.Trim) Then Continue For
                Dim sheet As New DataTable(name.Trim)
                For Each line As String In Run("mdb-export", file, name.Trim).Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                    Dim values = TextFile.Split(line, ","c, """"c)
                    If sheet.Columns.Count = 0 Then
                        values.ForEach(Sub(v) sheet.Columns.Add(v))
                    Else
                        TextFile.AddRow(sheet, values)
                    End If
                Next
                XmlFile.LoadTable(sheet, Efd.GetTable(name.Trim))
            Next
            Return True
        End Function

        Private Shared Function Run(command As String, ParamArray args() As String) As String
            Dim info As New ProcessStartInfo(command, String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False, .RedirectStandardOutput = True}
            Using p = Process.Start(info)
                Dim output As String = p.StandardOutput.ReadToEnd
                p.WaitForExit()
                Return output
            End Using
        End Function
    End Class

End Namespace
