' Stand-in for the host's database layer (EarthSoft.Common.Data): a connection to the host's database,
' here PostgreSQL through Npgsql. The class keeps the name SqlConnection that the handler checks for.
Imports System.Data
Imports Npgsql

Namespace Common.Data

    Public Class SafeSqlString
        Private ReadOnly sql As String

        Public Sub New(sql As String)
            Me.sql = sql
        End Sub

        Public Overrides Function ToString() As String
            Return sql
        End Function
    End Class

    Public Class SelectedFacility
        Public Property Code As String
        Public Property Name As String
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property City As String
        Public Property State As String
        Public Property County As String
    End Class

    Public MustInherit Class Connection
        Public Enum Ids
            Sample
        End Enum

        Public Property FacilityId As Integer
        Public Property SelectedFacility As SelectedFacility

        Public MustOverride Function Clone() As Connection
        Public MustOverride Sub Fill(data As DataSet, tableName As String, sql As SafeSqlString)
        Public MustOverride Function ExecuteScalar(sql As String) As Object
        Public MustOverride Function CurrentId(id As Ids) As Integer
    End Class

    Public Class SqlConnection
        Inherits Connection

        Public ReadOnly Property ConnectionString As String

        ''' <summary>Opens the host's database for a facility; SelectedFacility is its dt_facility row.</summary>
        Public Sub New(connectionString As String, facilityId As Integer)
            Me.ConnectionString = connectionString
            Me.FacilityId = facilityId
            Dim facility As New DataTable
            Using adapter As New NpgsqlDataAdapter("select * from dt_facility where facility_id = @id", connectionString)
                adapter.SelectCommand.Parameters.AddWithValue("id", facilityId)
                adapter.Fill(facility)
            End Using
            If facility.Rows.Count = 0 Then Throw New ArgumentException(String.Format("No facility {0} in the database.", facilityId))
            Dim row As DataRow = facility.Rows(0)
            SelectedFacility = New SelectedFacility With {.Code = row("facility_code").ToString, .Name = row("facility_name").ToString,
                .Address1 = row("address_1").ToString, .Address2 = row("address_2").ToString, .City = row("city").ToString,
                .State = row("state").ToString, .County = row("county").ToString}
        End Sub

        Public Overrides Function Clone() As Connection
            Return New SqlConnection(ConnectionString, FacilityId)
        End Function

        ''' <summary>Fills the named table; a table the DataSet already holds keeps its own columns only.</summary>
        Public Overrides Sub Fill(data As DataSet, tableName As String, sql As SafeSqlString)
            Dim result As New DataTable(tableName)
            Using adapter As New NpgsqlDataAdapter(sql.ToString, ConnectionString)
                adapter.Fill(result)
            End Using
            If Not data.Tables.Contains(tableName) Then
                data.Tables.Add(result)
                Return
            End If
            Dim target As DataTable = data.Tables(tableName)
            For Each source As DataRow In result.Rows
                Dim row As DataRow = target.NewRow
                For Each col As DataColumn In result.Columns
                    If target.Columns.Contains(col.ColumnName) AndAlso Not source.IsNull(col) Then row(col.ColumnName) = source(col)
                Next
                target.Rows.Add(row)
            Next
        End Sub

        Public Overrides Function ExecuteScalar(sql As String) As Object
            Using connection As New NpgsqlConnection(ConnectionString), command As New NpgsqlCommand(sql, connection)
                connection.Open()
                Return command.ExecuteScalar
            End Using
        End Function

        ''' <summary>The latest sample id of the facility.</summary>
        Public Overrides Function CurrentId(id As Ids) As Integer
            Using connection As New NpgsqlConnection(ConnectionString), command As New NpgsqlCommand("select coalesce(max(sample_id), 0) from dt_sample where facility_id = @id", connection)
                command.Parameters.AddWithValue("id", FacilityId)
                connection.Open()
                Return CInt(command.ExecuteScalar)
            End Using
        End Function
    End Class

End Namespace
