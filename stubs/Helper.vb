' Stand-in for the host's web helper library: database connections, stored functions and error
' messages, on the PostgreSQL database that stubs/setup-db.sh sets up.
Imports System.Data.Common
Imports System.Net
Imports Npgsql

Namespace Fennoren.Web.Help
    Public Enum ErrorMsgFormat
        HTML
    End Enum

    Public Class Helper
        ''' <summary>
        ''' A new, closed connection to the database named by the environment variable
        ''' FENNOREN_DB, or to the database on this machine that stubs/setup-db.sh creates.
        ''' </summary>
        Public Shared Function GetConnection() As DbConnection
            Dim ConnectionString As String = Environment.GetEnvironmentVariable("FENNOREN_DB")
            If String.IsNullOrEmpty(ConnectionString) Then
                ConnectionString = "Host=localhost;Username=fennoren;Password=fennoren;Database=fennoren"
            End If
            Return New NpgsqlConnection(ConnectionString)
        End Function

        ''' <summary>
        ''' Runs the stored function with the value as its parameter and returns the text it
        ''' gives, or the database's error message when it fails.
        ''' </summary>
        Public Shared Function GetResult4StoredProcedure(ProcedureName As String, Value As String) As String
            Try
                Using Con As DbConnection = GetConnection()
                    Con.Open()
                    Dim Cmd As DbCommand = Con.CreateCommand()
                    Cmd.CommandText = "SELECT " & ProcedureName & "(@Value)"
                    Dim Param As DbParameter = Cmd.CreateParameter()
                    Param.ParameterName = "Value"
                    Param.Value = Value
                    Cmd.Parameters.Add(Param)
                    Return CStr(Cmd.ExecuteScalar())
                End Using
            Catch ex As DbException
                Return ex.Message
            End Try
        End Function

        Public Shared Function FormatErrorMessage(ex As Exception, Format As ErrorMsgFormat) As String
            Return "<div class=""error"">" & WebUtility.HtmlEncode(ex.Message) & "</div>"
        End Function
    End Class
End Namespace
