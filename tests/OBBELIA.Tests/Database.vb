' The host's database for the tests: rows are inserted with parameters through Npgsql.
Imports Npgsql

Friend Module Database
    ''' <summary>
    ''' The OBBELIA_DB environment variable takes precedence; a local default connection is used
    ''' only when it is unset.
    ''' </summary>
    Public ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("OBBELIA_DB"), "Host=127.0.0.1;Username=obbelia;Password=obbelia;Database=obbelia")

    Public Function Scalar(sql As String, ParamArray values() As Object) As Object
        Using connection As New NpgsqlConnection(ConnectionString), command As New NpgsqlCommand(sql, connection)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("p" & i, values(i))
            Next
            connection.Open()
            Return command.ExecuteScalar
        End Using
    End Function

    ''' <summary>A new facility with a unique code; returns its id.</summary>
    Public Function NewFacility(ByRef code As String, Optional status As String = "A") As Integer
        ' Twelve hex characters of a fresh GUID give each call its own code, so tests can share
        ' one database without clearing it. The ByRef parameter hands that code back to the
        ' caller.
        code = "F" & Guid.NewGuid.ToString("N").Substring(0, 12)
        Return CInt(Scalar("insert into dt_facility (facility_code, facility_name, address_1, address_2, city, state, county, status_flag, coord_type_code) " &
                           "values (@p0, 'Plant ' || @p0, '1 Road', '', 'Springfield', 'IL', 'Sangamon', @p1, 'LATLONG') returning facility_id", code, status))
    End Function

    ''' <summary>
    ''' Pairs the test connection string with the facility id, normally one just returned by
    ''' NewFacility.
    ''' </summary>
    Public Function Connect(facilityId As Integer) As EarthSoft.Common.Data.SqlConnection
        Return New EarthSoft.Common.Data.SqlConnection(ConnectionString, facilityId)
    End Function
End Module
