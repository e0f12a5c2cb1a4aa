' Stand-in for the host's grid, the edp object that the host hands to the handler's grid events.
Imports System.Data

Namespace EDP

    Public Class EddGrid
        ''' <summary>
        ''' Re-runs the host's and the handler's checks of a grid cell: a ColumnChanged for its column,
        ''' with the value it holds. The handler's Grid_AfterCellUpdate is not called again.
        ''' </summary>
        Public Sub AfterCellUpdate(sender As Object, cell As Object)
            Dim row As DataRow = CType(cell.Row.ListObject, DataRowView).Row
            Dim column As String = cell.Column.Key
            row(column) = row(column)
        End Sub
    End Class

End Namespace
