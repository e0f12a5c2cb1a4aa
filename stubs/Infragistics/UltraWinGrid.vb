' Stand-in for Infragistics' grid cell objects (Infragistics.Win.UltraWinGrid) that the host hands to the
' handler's grid events: a cell of a row bound to a DataRowView.
Imports System.Data

Namespace Win.UltraWinGrid

    Public Class UltraGridColumn
        Public Property Key As String
    End Class

    Public Class UltraGridRow
        Public ReadOnly Property ListObject As DataRowView
        Public ReadOnly Property Cells As CellsCollection

        Public Sub New(row As DataRowView)
            ListObject = row
            Cells = New CellsCollection(Me)
        End Sub
    End Class

    Public Class CellsCollection
        Private ReadOnly row As UltraGridRow

        Friend Sub New(row As UltraGridRow)
            Me.row = row
        End Sub

        Default Public ReadOnly Property Item(key As String) As UltraGridCell
            Get
                If Not row.ListObject.Row.Table.Columns.Contains(key) Then Throw New ArgumentException(key)
                Return New UltraGridCell(row, key)
            End Get
        End Property
    End Class

    ''' <summary>A cell; its value reads and writes the bound row.</summary>
    Public Class UltraGridCell
        Public ReadOnly Property Row As UltraGridRow
        Public ReadOnly Property Column As UltraGridColumn

        Public Sub New(row As UltraGridRow, key As String)
            Me.Row = row
            Column = New UltraGridColumn With {.Key = key}
        End Sub

        Public Property Value As Object
            Get
                Return Row.ListObject(Column.Key)
            End Get
            Set(value As Object)
                Row.ListObject.Row(Column.Key) = If(value, DBNull.Value)
            End Set
        End Property
    End Class

    Public Class CellEventArgs
        Inherits EventArgs
        Public ReadOnly Property Cell As UltraGridCell

        Public Sub New(cell As UltraGridCell)
            Me.Cell = cell
        End Sub
    End Class

End Namespace
