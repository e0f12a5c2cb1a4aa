Imports System.Windows.Forms
Imports EarthSoft.EDP
Imports EarthSoft.EDP.EDDInternalTypes
Imports Microsoft.Identity.Client
Imports System.Runtime.InteropServices
Imports Infragistics.Win

Partial Public Class OBBELIAHandler
    Inherits EarthSoft.EDP.EddCustomHandler


    ''' <summary>
    ''' Parameters are Object, so e.Cell and edp.AfterCellUpdate are resolved at run time; a
    ''' misspelt member or cell key fails only when that column is edited.
    ''' </summary>
    Private Sub TestResultsQCVal_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)


        'Code to facilitate autofilling data in the spreadsheet. 
        'Runs whenever a cell is updated.
        Select Case e.Cell.Column.Key.ToLower
            ' Column keys are lowercased before matching, so case labels must stay lowercase;
            ' edits to any other column fall through and refresh nothing.
            Case "result_error_delta"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_original_conc"))
        End Select

    End Sub

    Private Sub TestResultsQCApp_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)


        'Code to facilitate autofilling data in the spreadsheet. 
        'Runs whenever a cell is updated.
        Select Case e.Cell.Column.Key.ToLower
            Case "result_error_delta"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_original_conc"))
        End Select

    End Sub

    Private Sub TestResultsVal_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)


        'Code to facilitate autofilling data in the spreadsheet. 
        'Runs whenever a cell is updated.

        Select Case e.Cell.Column.Key.ToLower


            ' One edit can affect several dependent cells, so each one is refreshed in turn.
            Case "result_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))
            Case "result_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
            Case "result_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            Case "reporting_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))

        End Select


    End Sub


End Class
