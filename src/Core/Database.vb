Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' Runs the domain layer's queries against the PostgreSQL database named by the
    ''' connection string "Mediware" in web.config. Values always travel as parameters.
    ''' </summary>
    Friend Module Database

        Private ReadOnly Property ConnectionString As String
            Get
                Return ConfigurationManager.ConnectionStrings("Mediware").ConnectionString
            End Get
        End Property

        ''' <summary>Runs a query; parameters are given as name, value, name, value, ...</summary>
        Friend Function GetDataTable(ByVal sql As String, ByVal ParamArray parameters As Object()) As DataTable
            Dim dt As New DataTable
            Using con As New NpgsqlConnection(ConnectionString), cmd As New NpgsqlCommand(sql, con)
                AddParameters(cmd, parameters)
                Using da As New NpgsqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

        Friend Function GetScalar(ByVal sql As String, ByVal ParamArray parameters As Object()) As Object
            Using con As New NpgsqlConnection(ConnectionString), cmd As New NpgsqlCommand(sql, con)
                AddParameters(cmd, parameters)
                con.Open()
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Private Sub AddParameters(ByVal cmd As NpgsqlCommand, ByVal parameters As Object())
            For i As Integer = 0 To parameters.Length - 1 Step 2
                ' A missing query value (Nothing) is sent as an empty string.
                cmd.Parameters.AddWithValue(CStr(parameters(i)), If(parameters(i + 1), CObj("")))
            Next
        End Sub

    End Module

End Namespace
