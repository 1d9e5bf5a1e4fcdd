' Stands in for SQL Server Management Objects (SMO), namespace Microsoft.SqlServer.Management.Common.
' The served SMO package cannot be used here: 181.x's ServerConnection takes a Microsoft.Data.SqlClient
' connection while the code hands it a System.Data.SqlClient one, and that client needs a Windows-only
' native library on .NET Framework; 161.x does not restore. Only the members the library calls, each
' sending T-SQL over a System.Data.SqlClient connection.
Namespace Microsoft.SqlServer.Management.Common

    ''' <summary>Statements are always executed (capturing is not offered).</summary>
    Public Enum SqlExecutionModes
        ExecuteSql = 1
    End Enum

    ''' <summary>The connection a Server works through: a given SqlConnection, or one that Connect
    ''' builds from ServerInstance and the login settings. Commands open it when it is closed.</summary>
    Public Class ServerConnection
        Private _cnn As SqlConnection

        Public Property ServerInstance As String
        Public Property Login As String
        Public Property Password As String
        Public Property LoginSecure As Boolean = True
        ''' <summary>Seconds per statement, 0 = no limit.</summary>
        Public Property StatementTimeout As Integer = 600
        Public Property SqlExecutionModes As SqlExecutionModes = SqlExecutionModes.ExecuteSql

        Public Sub New(sqlConnection As SqlConnection)
            _cnn = sqlConnection
        End Sub

        Public Sub New(serverInstance As String)
            Me.ServerInstance = serverInstance
        End Sub

        Public Sub Connect()
            If _cnn Is Nothing Then
                Dim b As New SqlConnectionStringBuilder With {.DataSource = ServerInstance, .InitialCatalog = "master", .IntegratedSecurity = LoginSecure}
                If Not LoginSecure Then
                    b.UserID = Login
                    b.Password = Password
                End If
                _cnn = New SqlConnection(b.ConnectionString)
            End If
            If _cnn.State <> ConnectionState.Open Then _cnn.Open()
        End Sub

        Public Sub Disconnect()
            If _cnn IsNot Nothing Then _cnn.Close()
        End Sub

        ''' <summary>Runs the script batch by batch (split at GO lines) in the connection's current
        ''' database. Returns the total of rows affected, -1 when no batch reported any.</summary>
        Public Function ExecuteNonQuery(sqlCommand As String) As Integer
            Dim total As Integer = -1
            For Each batch As String In Regex.Split(sqlCommand, "^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                If batch.Trim() = "" Then Continue For
                Dim n As Integer = Cmd(batch).ExecuteNonQuery()
                If n >= 0 Then total = Math.Max(total, 0) + n
            Next
            Return total
        End Function

        ''' <summary>A command on the (opened) connection; args become @p0, @p1, ...</summary>
        Friend Function Cmd(sql As String, ParamArray args() As Object) As SqlCommand
            Connect()
            Dim c As New SqlCommand(sql, _cnn) With {.CommandTimeout = StatementTimeout}
            For i As Integer = 0 To args.Length - 1
                c.Parameters.AddWithValue("@p" & i, args(i))
            Next
            Return c
        End Function

        Friend Function Table(sql As String, ParamArray args() As Object) As DataTable
            Dim t As New DataTable
            Using r As SqlDataReader = Cmd(sql, args).ExecuteReader()
                t.Load(r)
            End Using
            Return t
        End Function
    End Class
End Namespace
