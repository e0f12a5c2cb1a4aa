' The host's part and no more: builds the OBBELIA format, creates and attaches the handler, calls
' AddDataHandlers, opens the EDD and prints each row's errors and warnings with the handler's messages.
' As the host's grid, it can edit a cell (--edit) or click its button (--button); --host runs it in an
' app domain of the host's name.
Imports System.Data
Imports System.IO
Imports EarthSoft.EDP
Imports Infragistics.Win.UltraWinGrid

Module Program

    Function Main(args() As String) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: Example.exe EDD-FILE [--reference VALUES.xml] [--section NAME] [--connection STRING --facility ID] [--presample TASK field|lab] [--sign yes] [--host NAME] [--edit SECTION.ROW.COLUMN=VALUE] [--button SECTION.ROW.COLUMN]")
            Return 2
        End If
        Dim options As New Dictionary(Of String, String)
        For i As Integer = 1 To args.Length - 2 Step 2
            options(args(i)) = args(i + 1)
            If args(i) = "--presample" AndAlso i + 2 < args.Length Then options("--for") = args(i + 2) : i += 1
        Next
        If options.ContainsKey("--host") AndAlso AppDomain.CurrentDomain.FriendlyName <> options("--host") Then
            Return AppDomain.CreateDomain(options("--host")).ExecuteAssembly(GetType(Program).Assembly.Location, args)
        End If

        Dim efd As New EddFormatDefinition(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OBBELIA.xsd"))
        If options.ContainsKey("--reference") Then efd.package.LoadReferenceValues(options("--reference"))
        If options.ContainsKey("--connection") Then
            efd.package.Connection = New EarthSoft.Common.Data.SqlConnection(options("--connection"), CInt(options("--facility")))
        End If
        Dim handler As New OBBELIA.OBBELIAHandler
        efd.Attach(handler)
        handler.AddDataHandlers(efd)

        If options.ContainsKey("--presample") Then
            ' The pre-sampling EDD is written as XML, which Open reads back, under the name the handler gives.
            Dim file As String = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(args(0))), handler.PopulatePreSamplingEdd(efd, efd.package, options("--presample"), options("--for")) & ".xml")
            efd.WriteXml(file)
            Console.WriteLine("Pre-sampling EDD written to {0}", file)
            Return 0
        End If

        Dim section As String = If(options.ContainsKey("--section"), options("--section"), Path.GetFileNameWithoutExtension(args(0)))
        If Not handler.Open(args(0), efd, section) Then
            Console.WriteLine("The EDD could not be opened.")
            Return 1
        End If

        If options.ContainsKey("--edit") Then
            ' A user's edit of the grid cell: the value is set in the row, then the host's after-update event.
            Dim edit() As String = options("--edit").Split({"="c}, 2)
            Dim cell As UltraGridCell = GridCell(efd, edit(0))
            cell.Value = If(edit(1) = "", Nothing, edit(1))
            handler.Grid_AfterCellUpdate(Nothing, New CellEventArgs(cell), New EddGrid)
        End If

        If options.ContainsKey("--button") Then
            Dim cell As UltraGridCell = GridCell(efd, options("--button"))
            handler.Grid_ClickCellButton(Nothing, New CellEventArgs(cell), New EddGrid)
            For Each column As DataColumn In cell.Row.ListObject.Row.Table.Columns
                Console.WriteLine("{0}={1}", column.ColumnName, cell.Row.ListObject(column.ColumnName))
            Next
            Return 0
        End If

        If options.ContainsKey("--sign") Then
            System.Windows.Forms.Application.Run(New OBBELIA.SignSubmit(efd))
            Return 0
        End If

        For Each table As DataTable In efd.Tables
            For Each row As DataRow In table.Rows
                If efd.IsCommentRow(row) Then Continue For
                Report(handler, table, row, Nothing, row.RowError)
                For Each column As DataColumn In row.GetColumnsInError
                    Report(handler, table, row, column, row.GetColumnError(column))
                Next
            Next
        Next
        Return 0
    End Function

    ''' <summary>The grid's cell for SECTION.ROW.COLUMN, ROW counted from 1.</summary>
    Private Function GridCell(efd As EddFormatDefinition, name As String) As UltraGridCell
        Dim parts() As String = name.Split({"."c}, 3)
        Dim row As DataRow = efd.Tables(parts(0)).Rows(CInt(parts(1)) - 1)
        Return New UltraGridRow(row.Table.DefaultView.Cast(Of DataRowView).First(Function(v) v.Row Is row)).Cells.Item(parts(2))
    End Function

    Private Sub Report(handler As OBBELIA.OBBELIAHandler, table As DataTable, row As DataRow, column As DataColumn, codes As String)
        For Each code As EddErrors In EddError.Codes(codes)
            Dim kind As String = If(handler.Err.GetStatus(code) = EddError.ErrorStatus.ErrIgnored, "warning", "error")
            Console.WriteLine("{0} row {1} {2}: {3} {4} - {5}", table.TableName, table.Rows.IndexOf(row) + 1,
                If(column Is Nothing, "(row)", column.ColumnName), CInt(code), kind, handler.ErrorMessage(code, row, column))
        Next
    End Sub

End Module
