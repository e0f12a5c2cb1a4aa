' Loads an EDD file into the format definition, picking a reader by file extension, then runs
' ERR20 on each lab sample row and, in enterprise mode, ReplaceStandardErrors on each row of the
' tables named in sdgSections. The other functions are per-row mapping helpers. The validation
' helpers share IsValidation and resetValFlag: ResetValidationFlag arms a new check, and the next
' IsNotValidation call decides whether only validation results are loaded. Once that is true,
' GetValue returns DBNull until the next reset.
Imports EarthSoft.Common
Imports EarthSoft.EDP
Imports System.Net.Http
Imports Newtonsoft
Imports System.IO
Imports Microsoft.Identity.Client
Imports Infragistics
Imports Newtonsoft.Json

Partial Public Class OBBELIAHandler
    Inherits EddCustomHandler

#Region "Open Functionality and Support"

#Region "Matrix Class for Field Readings"
    Function MatrixClass_FIELD(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim dtClass As DataTable = targetRow.Table.DataSet.Tables("rt_matrix_class")

        If dtClass IsNot Nothing Then
            ' The row is added only when no FIELD class exists, so repeated calls never duplicate
            ' it. A missing rt_matrix_class table is skipped, but FIELD is still returned.
            If dtClass.Select(" matrix_class = 'FIELD' ").Length = 0 Then
                dtClass.Rows.Add(New Object() {"FIELD", "FIELD", "A", targetRow("ebatch")})
            End If
        End If
        Return "FIELD"

    End Function
#End Region

#Region "Get File Content - Resolve EDD file and SDGFile"
    Function GetFileContent(ByVal eddRow As DataRow, ByVal targetRow As DataRow)
        'Without an external URL the content is returned as is; otherwise the URL is returned encoded as a .uri file.
        If eddRow.IsNull("external_url") OrElse String.IsNullOrEmpty(eddRow("external_url").ToString()) Then
            Return eddRow("content")
        End If

        ' The target row is marked as a .uri file and the URL bytes in the default encoding are
        ' returned as base64 in place of the content.
        targetRow("file_type") = ".uri"
        Return Convert.ToBase64String(Text.Encoding.Default.GetBytes(eddRow("external_url").ToString))
    End Function

#End Region

#End Region

#Region "Validation Workaround"
    Function IsNotValidation(ByVal eddRow As System.Data.DataRow, ByVal column As String) As Boolean
        Try
            ' A null column counts as validation, so GetValue returns DBNull and never calls
            ' GetSampleDate for it.
            If eddRow.IsNull(column) Then
                Return False
            End If
            ' Once validation is flagged, later calls return at once until ResetValidationFlag
            ' sets resetValFlag again.
            If IsValidation AndAlso Not resetValFlag Then
                Return False
            End If

            resetValFlag = False
            ' Validation holds only when TestResultsVal has rows and both TestResults and
            ' TestResultsQC are empty; 3, 0 and 0 rows gives validation, while 3, 1 and 0 does
            ' not. A negative result leaves IsValidation False, so each later call checks again.
            If (HasDataRows(TestResultsVal) AndAlso Not HasDataRows(TestResults) AndAlso Not HasDataRows(TestResultsQC)) Then
                Dim msg As String = String.Format("Has Validation.  {0}.{1} - TestResultVal rows = {2}, TestResults rows = {3}, TestResultsQC rows = {4}", eddRow.Table.TableName, column, TestResultsVal.Rows.Count, TestResults.Rows.Count, TestResultsQC.Rows.Count)
                _Log.Debug(msg)

                IsValidation = True
                Return False
            Else
                Dim msg As String = String.Format("Does Not Validation.  {0}.{1} - TestResultVal rows = {2}, TestResults rows = {3}, TestResultsQC rows = {4}", eddRow.Table.TableName, column, TestResultsVal.Rows.Count, TestResults.Rows.Count, TestResultsQC.Rows.Count)
                _Log.Debug(msg)
            End If

            Return True
        Catch ex As Exception
            ' Any failure here treats the row as not validation, so the raw value passes through.
            _Log.Debug(ex)
            Return True
        End Try

    End Function

    Public Function GetValue(ByVal eddRow As System.Data.DataRow, ByVal column As String) As Object
        Try
            ' The log call itself invokes IsNotValidation, so the call below already sees
            ' resetValFlag cleared and any validation state it set.
            _Log.Debug(String.Format("GetValue: {0}.{1} = {2}, Is Validation = {3}", eddRow.Table.TableName, column, eddRow(column).ToString(), Not IsNotValidation(eddRow, column)))
            If IsNotValidation(eddRow, column) Then
                If column = "sample_date" Then
                    Return GetSampleDate(eddRow)
                End If
                Return eddRow(column)
            End If
            'We Found a Validation Result.  No Field Values should be present
            Return DBNull.Value
        Catch ex As Exception
            _Log.Debug(ex)
            ' If anything fails, the raw column value is returned, even for validation rows.
            Return eddRow(column)
        End Try
    End Function

    Function ResetValidationFlag(ByVal eddRow As System.Data.DataRow) As Boolean
        If resetValFlag = False Then
            _Log.Debug("Resetting validation flag.")
        End If
        IsValidation = False
        resetValFlag = True
        Return True
    End Function

    Public Function HasValue(ByVal eddRow As System.Data.DataRow, ByVal column As String) As Boolean
        ' The column name is trimmed, so padded names still match.
        Return Not eddRow.IsNull(column.Trim())
    End Function
#End Region

    Public Overrides Function Open(filename As String, ByRef Efd As EarthSoft.EDP.EddFormatDefinition, Optional tablename As String = "") As Boolean
        Dim ok As Boolean = False
        Me.IsLoading = True
        Try
            Dim ext As String = Path.GetExtension(filename).ToLower()
            Select Case ext
                Case ".xls", ".xlsx"
                    ok = IO.ExcelFile.LoadWorkbook(filename, Efd)

                Case ".xml"
                    ok = IO.XmlFile.LoadFile(filename, Efd)

                Case ".csv"
                    ' CSV files are read with a comma delimiter and a double-quote qualifier.
                    ' Other unknown extensions use the text reader's defaults.
                    ok = IO.TextFile.LoadFile(filename, Efd.GetTable(tablename), ","c, """"c)

                Case ".zip", ".edd"
                    ok = IO.ZipFile.LoadFile(filename, Efd)

                Case ".mdb"
                    ok = IO.MdbFile.LoadDatabase(filename, Efd)

                Case Else
                    ok = IO.TextFile.LoadFile(filename, Efd.GetTable(tablename))
            End Select
        Finally

            ' This post-processing runs even when a reader throws; the exception then propagates
            ' and ok is not returned.
            Me.IsLoading = False
            For Each dr As DataRow In Me.LabSample.Rows
                ERR20(dr)
            Next

            If IsEnterprise() Then

                For Each tbl As DataTable In Me.FormatDefinition.Tables
                    If sdgSections.ContainsKey(tbl.TableName) Then

                        For Each dr As DataRow In tbl.Rows
                            ReplaceStandardErrors(dr)
                        Next dr
                    End If
                Next tbl

            End If

        End Try
        Return ok
    End Function
End Class
