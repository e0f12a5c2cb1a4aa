' Stand-in for the host's base class of format handlers (EarthSoft.EDP.EddCustomHandler).
Imports System.Data

Namespace EDP

    Public MustInherit Class EddCustomHandler
        Protected _Err As EddError

        ''' <summary>The error object the host hands over when it attaches the handler.</summary>
        Public Overridable Property Err As EddError
            Get
                Return _Err
            End Get
            Set(value As EddError)
                _Err = value
            End Set
        End Property

        Public Overridable Function ErrorMessage(err As EddErrors) As String
            Return If(_Err, New EddError).Message(err)
        End Function

        Public Overridable Function ErrorMessage(err As EddErrors, eddRow As DataRow, eddColumn As DataColumn) As String
            Return ErrorMessage(err)
        End Function

        Public Overridable ReadOnly Property edpSubmit_Url As String
            Get
                Return String.Empty
            End Get
        End Property

        Public Overridable Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        End Sub

        Public Overridable Sub Grid_AfterCellUpdate(sender As Object, e As Object, edp As Object)
        End Sub

        Public Overridable Sub Grid_ClickCellButton(sender As Object, e As Object, edp As Object)
        End Sub

        Public Overridable Function RemapCode(sourceColumn As String, eddRow As DataRow, targetColumn As String, targetRow As DataRow) As String
            Return Nothing
        End Function

        Public Overridable Function PopulatePreSamplingEdd(Efd As EddFormatDefinition, Pkg As EddPackage, TaskCode As String, FieldOrLab As String) As String
            Return Nothing
        End Function

        Public Overridable Function Open(filename As String, ByRef Efd As EddFormatDefinition, Optional tablename As String = "") As Boolean
            Return False
        End Function

        Public Sub AddError(row As DataRow, err As EddErrors)
            row.RowError = EddError.Edit(row.RowError, err, True)
        End Sub

        Public Sub RemoveError(row As DataRow, err As EddErrors)
            row.RowError = EddError.Edit(row.RowError, err, False)
        End Sub

        Public Sub AddError(row As DataRow, col As DataColumn, err As EddErrors)
            row.SetColumnError(col, EddError.Edit(row.GetColumnError(col), err, True))
        End Sub

        Public Sub RemoveError(row As DataRow, col As DataColumn, err As EddErrors)
            row.SetColumnError(col, EddError.Edit(row.GetColumnError(col), err, False))
        End Sub

        Public Function GetSampleDate(row As DataRow) As Date
            Return DateOf(row, "sample_date", "sample_time")
        End Function

        Public Function GetAnalysisDate(row As DataRow) As Date
            Return DateOf(row, "analysis_date", "analysis_time")
        End Function

        Public Function GetPrepDate(row As DataRow) As Date
            Return DateOf(row, "prep_date", "prep_time")
        End Function

        Public Function GetLeachateDate(row As DataRow) As Date
            Return DateOf(row, "leachate_date", "leachate_time")
        End Function

        ''' <summary>dt_sample's sample_id for the EDD row's sys_sample_code, -1 where there is none.</summary>
        Public Function GetSampleId(eddRow As DataRow, targetRow As DataRow) As Integer
            Dim samples As DataTable = targetRow.Table.DataSet.Tables("dt_sample")
            If samples Is Nothing OrElse eddRow.IsNull("sys_sample_code") Then Return -1
            Dim rows() As DataRow = samples.Select(String.Format("sys_sample_code='{0}'", eddRow("sys_sample_code").ToString.Replace("'", "''")))
            Return If(rows.Length > 0, CInt(rows(0)("sample_id")), -1)
        End Function

        ''' <summary>The date column joined with its time column where the table has one; MinValue when empty.</summary>
        Private Shared Function DateOf(row As DataRow, dateColumn As String, timeColumn As String) As Date
            Dim value As Date
            If Not row.Table.Columns.Contains(dateColumn) OrElse row.IsNull(dateColumn) Then Return Date.MinValue
            Dim text As String = row(dateColumn).ToString
            If row.Table.Columns.Contains(timeColumn) AndAlso Not row.IsNull(timeColumn) Then text &= " " & row(timeColumn).ToString
            If Date.TryParse(text, value) Then Return value
            Return Date.MinValue
        End Function
    End Class

End Namespace
