''' <summary>
''' A query's result, as a DataTable, and the runner of commands. The connection string (Npgsql's
''' form) comes from the environment variable DB_CONNECTION.
''' </summary>
Public Class clsDB
    Inherits DataTable

    Public Sub New()

    End Sub

    Public Sub New(ByVal pCommand As NpgsqlCommand)

        Using conn As New NpgsqlConnection(Environment.GetEnvironmentVariable("DB_CONNECTION"))
            pCommand.Connection = conn
            Using da As New NpgsqlDataAdapter(pCommand)
                da.Fill(Me)
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Runs the command and returns True, or logs the exception with psLogText and returns False.
    ''' pbOption and psOption are passed by the callers and not used here.
    ''' </summary>
    Public Function bExNonQuery(ByVal pCommand As NpgsqlCommand, ByVal pbOption As Boolean, ByVal psLogText As String, ByVal psOption As String) As Boolean

        Try

            Using conn As New NpgsqlConnection(Environment.GetEnvironmentVariable("DB_CONNECTION"))
                conn.Open()
                pCommand.Connection = conn
                pCommand.ExecuteNonQuery()
            End Using
            Return True

        Catch ex As Exception

            Dim EL As New DLL_Error_Log.clsErrorLog
            EL.errLog(ex, psLogText)
            Return False

        End Try

    End Function

End Class
