' Stand-in for the host's format definition (EarthSoft.EDP.EddFormatDefinition and its tables, columns,
' relations, mappings and package), built from the format's XSD.
Imports System.Collections.Generic
Imports System.Data
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema

Namespace EDP

    Public Class EddFormatDefinition
        Inherits DataSet

        Public Const EddNamespace As String = "urn:edp-format"
        Public Property Schema As XmlSchema
        Public Property Name As String
        Public Property CommentIndicator As String = "#"
        Public Property package As EddPackage

        Public Sub New(xsdFile As String)
            Dim schemas As New XmlSchemaSet
            Using reader = XmlReader.Create(xsdFile)
                Schema = XmlSchema.Read(reader, Nothing)
            End Using
            Schema.SourceUri = New Uri(Path.GetFullPath(xsdFile)).AbsoluteUri
            schemas.Add(Schema)
            schemas.Compile()
            Name = Schema.Id
            DataSetName = Schema.Id
            For Each root As XmlSchemaElement In Schema.Elements.Values
                For Each item As XmlSchemaElement In CType(CType(root.SchemaType, XmlSchemaComplexType).Particle, XmlSchemaGroupBase).Items
                    Tables.Add(New EddTable(item))
                Next
                For Each node As XmlNode In AppInfo(root.Annotation)
                    If node.LocalName = "relation" Then
                        Dim parent = Tables(node.Attributes("parent").Value), child = Tables(node.Attributes("child").Value), key = node.Attributes("key").Value
                        Relations.Add(New EddRelation(node.Attributes("name").Value, parent.Columns(key), child.Columns(key)))
                    ElseIf node.LocalName = "key" Then
                        Dim table = Tables(node.Attributes("table").Value)
                        table.PrimaryKey = {table.Columns(node.Attributes("column").Value)}
                    End If
                Next
            Next
            package = New EddPackage
        End Sub

        ''' <summary>Attaches the format's handler, as the host does: the handler gets the error object.</summary>
        Public Sub Attach(handler As EddCustomHandler)
            handler.Err = New EddError
        End Sub

        Friend Shared Function AppInfo(annotation As XmlSchemaAnnotation) As List(Of XmlNode)
            Dim nodes As New List(Of XmlNode)
            If annotation Is Nothing Then Return nodes
            For Each item In annotation.Items
                If TypeOf item Is XmlSchemaAppInfo AndAlso CType(item, XmlSchemaAppInfo).Markup IsNot Nothing Then
                    For Each node As XmlNode In CType(item, XmlSchemaAppInfo).Markup
                        If TypeOf node Is XmlElement Then nodes.Add(node)
                    Next
                End If
            Next
            Return nodes
        End Function

        Public Function IsCommentRow(row As DataRow) As Boolean
            Return row.Table.Columns.Count > 0 AndAlso row(0).ToString.StartsWith(CommentIndicator)
        End Function

        Public Function GetTable(name As String) As EddTable
            Return CType(Tables(name), EddTable)
        End Function

        Public Function SignAndSave(fileName As String, user As String, hashedPassword As String) As Boolean
            Using stream As New FileStream(fileName, FileMode.Create)
                Return SignAndSave(stream, user, hashedPassword)
            End Using
        End Function

        ''' <summary>
        ''' Writes the EDD as a zip of section text files, with a signature entry naming the user and
        ''' holding the hashed password and each section's SHA-256 checksum.
        ''' </summary>
        Public Function SignAndSave(stream As Stream, user As String, hashedPassword As String) As Boolean
            Dim signature As New SignatureBuilder(user, hashedPassword)
            Using zip As New Compression.ZipArchive(stream, Compression.ZipArchiveMode.Create, True)
                For Each table As DataTable In Tables
                    If table.Rows.Count = 0 Then Continue For
                    Dim text As String = Common.IO.TextFile.Write(table)
                    Dim bytes() As Byte = Encoding.UTF8.GetBytes(text)
                    Using entry = zip.CreateEntry(table.TableName & ".txt").Open
                        entry.Write(bytes, 0, bytes.Length)
                    End Using
                    signature.AddSection(table.TableName, bytes)
                Next
                Using writer As New StreamWriter(zip.CreateEntry(SignatureEntry).Open)
                    writer.Write(signature.ToString)
                End Using
            End Using
            Return True
        End Function

        Public Const SignatureEntry As String = "signature.xml"

        Private Class SignatureBuilder
            Private ReadOnly doc As New XmlDocument
            Public Sub New(user As String, hashedPassword As String)
                doc.AppendChild(doc.CreateElement("signature"))
                doc.DocumentElement.SetAttribute("user", user)
                doc.DocumentElement.SetAttribute("password", hashedPassword)
            End Sub
            Public Sub AddSection(name As String, bytes() As Byte)
                Dim section = doc.CreateElement("section")
                section.SetAttribute("name", name)
                Using sha As SHA256 = SHA256.Create
                    section.SetAttribute("sha256", Convert.ToBase64String(sha.ComputeHash(bytes)))
                End Using
                doc.DocumentElement.AppendChild(section)
            End Sub
            Public Overrides Function ToString() As String
                Return doc.OuterXml
            End Function
        End Class
    End Class

    ''' <summary>A section of the format. The host's standard checks run on each edit, before the handler's.</summary>
    Public Class EddTable
        Inherits DataTable

        Public ReadOnly Property Mappings As New List(Of EddMapping)

        Public Sub New()
        End Sub

        Friend Sub New(element As XmlSchemaElement)
            MyBase.New(element.Name)
            For Each item As XmlSchemaElement In CType(CType(element.SchemaType, XmlSchemaComplexType).Particle, XmlSchemaGroupBase).Items
                Columns.Add(New EddColumn(item))
            Next
            For Each node As XmlNode In EddFormatDefinition.AppInfo(element.Annotation)
                If node.LocalName = "mapping" Then Mappings.Add(New EddMapping With {.TargetTable = node.Attributes("target").Value, .Node = node})
            Next
            AddHandler ColumnChanged, Sub(sender, e) StandardCheck(e.Row, e.Column)
        End Sub

        Public ReadOnly Property Format As EddFormatDefinition
            Get
                Return TryCast(DataSet, EddFormatDefinition)
            End Get
        End Property

        Public Sub InitializeLoad()
            BeginLoadData()
        End Sub

        ''' <summary>Ends a load and runs the standard checks on every row loaded.</summary>
        Public Sub FinalizeLoad()
            EndLoadData()
            For Each row As DataRow In Rows
                For Each col As DataColumn In Columns
                    StandardCheck(row, col)
                Next
            Next
        End Sub

        ''' <summary>ERR66 for a required column left empty, ERR69 for a value missing from its lookup.</summary>
        Public Sub StandardCheck(row As DataRow, col As DataColumn)
            If row.RowState = DataRowState.Detached OrElse Format Is Nothing OrElse Format.IsCommentRow(row) Then Exit Sub
            Dim column = CType(col, EddColumn)
            Dim empty As Boolean = row.IsNull(col) OrElse row(col).ToString.Length = 0
            row.SetColumnError(col, EddError.Edit(row.GetColumnError(col), EddErrors.ERR66, column.Required AndAlso empty))
            Dim missing As Boolean = False
            If Not empty AndAlso column.Lookup IsNot Nothing Then
                missing = column.Lookup.Table.Select(String.Format("[{0}]='{1}'", column.LookupColumn, row(col).ToString.Replace("'", "''"))).Length = 0
            End If
            row.SetColumnError(col, EddError.Edit(row.GetColumnError(col), EddErrors.ERR69, missing))
        End Sub
    End Class

    Public Class EddColumn
        Inherits DataColumn

        Public Property Required As Boolean
        Public Property LookupTable As String
        Public Property LookupColumn As String
        Public Property LookupSort As String

        Friend Sub New(element As XmlSchemaElement)
            MyBase.New(element.Name, GetType(String))
            Required = element.MinOccurs > 0
            For Each attribute As XmlAttribute In If(element.UnhandledAttributes, New XmlAttribute() {})
                Select Case attribute.LocalName
                    Case "lookup"
                        LookupTable = attribute.Value.Split("."c)(0)
                        LookupColumn = attribute.Value.Split("."c)(1)
                    Case "sort"
                        LookupSort = attribute.Value
                End Select
            Next
        End Sub

        ''' <summary>A view of the package's lookup table, sorted on its key, or Nothing when there is none.</summary>
        Public ReadOnly Property Lookup As DataView
            Get
                Dim format = TryCast(Table?.DataSet, EddFormatDefinition)
                If LookupTable Is Nothing OrElse format?.package Is Nothing OrElse Not format.package.Tables.Contains(LookupTable) Then Return Nothing
                Return New DataView(format.package.Tables(LookupTable), "", If(LookupSort, LookupColumn), DataViewRowState.CurrentRows)
            End Get
        End Property
    End Class

    Public Class EddRelation
        Inherits DataRelation

        Public Sub New(name As String, parent As DataColumn, child As DataColumn)
            MyBase.New(name, parent, child, False)
        End Sub

        Public Function GetParentRow(row As DataRow) As DataRow
            Return row.GetParentRow(Me)
        End Function

        Public Function GetChildRows(row As DataRow) As DataRow()
            Return row.GetChildRows(Me)
        End Function
    End Class

    Public Class EddMapping
        Public Property TargetTable As String
        Public Property Node As XmlNode
    End Class

    ''' <summary>The package: the host's reference tables, from the database or from a reference-values XML.</summary>
    Public Class EddPackage
        Inherits DataSet

        Private _connection As Common.Data.Connection

        ''' <summary>The database connection; Nothing when offline. Setting one fills the reference tables from it.</summary>
        Public Property Connection As Common.Data.Connection
            Get
                Return _connection
            End Get
            Set(value As Common.Data.Connection)
                _connection = value
                If value Is Nothing Then Return
                For Each name As String In {"rt_remap", "st_config", "rt_sample_type", "dt_action_level_parameter", "rt_unit_conversion_factor", "rt_qualifier", "rt_file_type"}
                    If Tables.Contains(name) Then Tables(name).Clear()
                    value.Fill(Me, name, New Common.Data.SafeSqlString("select * from " & name))
                Next
            End Set
        End Property

        Public Sub LoadReferenceValues(file As String)
            ReadXml(file, XmlReadMode.InferSchema)
        End Sub
    End Class

End Namespace

Namespace EDP.Checks

    ''' <summary>The host's result checks.</summary>
    Public Class Result
        Public Sub New(handler As EddCustomHandler)
        End Sub

        ''' <summary>True when each qualifier in the cell (comma, semicolon or space separated) is in the column's lookup.</summary>
        Public Function VerifyQualifiers(e As DataColumnChangeEventArgs) As Boolean
            Dim column = TryCast(e.Column, EddColumn)
            If column Is Nothing OrElse column.Lookup Is Nothing OrElse e.Row.IsNull(e.Column) Then Return True
            For Each qualifier As String In e.Row(e.Column).ToString.Split({","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
                If column.Lookup.Table.Select(String.Format("[{0}]='{1}'", column.LookupColumn, qualifier.Replace("'", "''"))).Length = 0 Then Return False
            Next
            Return True
        End Function
    End Class

End Namespace
