Imports System.Data.Common
Imports IXLAROBaseLib
Imports Microsoft.SqlServer.Management.Common
Imports System.Data.Common.DbConnection
Imports System.Windows.Forms


Partial Public Class clsSqlSrvMgmt
    ''' <summary>Creates a SMO-Server-Object from an existing SqlClient.SqlCnn (provides easier handling of the SMO-Object).</summary>
    ''' <param name="cnn"></param>
    ''' <param name="blnOpenCnnIfNotOpen"></param>
    ''' <param name="blnCnnWasOpened">Provides true, if connection was opened during this method and so should be closed by calling method again.</param>
    ''' <returns></returns>
    ''' <remarks>Warning: This ServerObj is based on the same connection and is strongly linked to the connection.</remarks>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Function CreateSmoServerObjFromCnn(cnn As SqlClient.SqlConnection, Optional blnOpenCnnIfNotOpen As Boolean = True, Optional ByRef blnCnnWasOpened As Boolean = False) As Microsoft.SqlServer.Management.Smo.Server
        Try
            ' Opens only a connection that is not open yet. With blnOpenCnnIfNotOpen False, a
            ' closed connection yields Nothing, so callers must test the result.
            If Not cnn.State = ConnectionState.Open Then
                'Open for DB-Information
                If blnOpenCnnIfNotOpen Then
                    cnn.Open()
                    ' Set only when this call opened cnn; the caller then owns closing it. The
                    ' flag is never reset here, so it should come in as False.
                    blnCnnWasOpened = True
                Else
                    Return Nothing
                End If
            End If
            'Create SMO-Server-Object
            Return New Microsoft.SqlServer.Management.Smo.Server(New ServerConnection(cnn))
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>Creates an SMO-Server-Object via a new ServerConnection.
    ''' Some separate LogIn information is necessary, in difference to CreateSmoServerObjFromCnn that can use the information of an existing connection.</summary>
    ''' <param name="srv"></param>
    ''' <param name="strServerAddress"></param>
    ''' <param name="cLogIn">A clsLogin Object (WAEBaseLib.clsLogIn) containing the LogIn information.
    ''' If not provided (is given as Nothing/null) the method asks the user for the LogIn parameters using the clsLogin method ShowLogInDlg.
    ''' If the user does not confirm the dialog, the method exits and provides srv = Nothing.</param>
    ''' <param name="blnDoConnect">If true, the server object is connected after creation.</param>
    ''' <remarks>The ServerObj is not linked to any existing connection.
    ''' If blnDoConnect is false, further work using srv will require an explicit call of .ConnectionContext.Connect()
    ''' </remarks>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Sub CreateSmoServerObj(ByRef srv As Microsoft.SqlServer.Management.Smo.Server, Optional strServerAddress As String = "", Optional ByRef cLogIn As clsLogIn = Nothing, Optional blnDoConnect As Boolean = True)
        Try
            ' A new clsLogIn is handed back through ByRef cLogIn, so the caller can reuse the
            ' entered credentials. RestoreDatabase relies on this.
            If cLogIn Is Nothing Then
                cLogIn = New clsLogIn
                If Not cLogIn.ShowLogInDlg("", strServerAddress, "", False, clsLogIn.AuthentModeEnum.SQLSrvOrWinAuth, String.IsNullOrEmpty(strServerAddress)) = DialogResult.OK Then
                    srv = Nothing
                    Return
                End If
            End If

            ' The Server object is created without a connection; the login settings below must be
            ' in place before Connect. Without an address the server entered in the dialog is used.
            srv = New Microsoft.SqlServer.Management.Smo.Server(If(String.IsNullOrEmpty(strServerAddress), cLogIn.ServerAddress, strServerAddress))
            'Set Connection Properties according to cLogin
            If cLogIn.TrustedConnection Then
                ' Windows authentication; Login and Password are left unset.
                srv.ConnectionContext.LoginSecure = True
            Else
                srv.ConnectionContext.LoginSecure = False
                srv.ConnectionContext.Login = cLogIn.UsrName
                srv.ConnectionContext.Password = cLogIn.PWD
            End If
            'connect
            If blnDoConnect Then srv.ConnectionContext.Connect()

        Catch ex As Exception
            Throw
        End Try
    End Sub

End Class
