Option Strict Off
Option Explicit On

Imports IXLAROBaseLib

Public Class LoginBroker

    Private Const conFunctCallPwd As String = "NotForYOU!"

    Public Sub New()

    End Sub

    Public Sub GetLogInSysUsr(ByRef cLogIn As clsLogIn)
        Dim cSBclsDC As Object = Nothing

        CreateSBclsDataConnect(cSBclsDC)
        ' Late bound, which Option Strict Off allows; the result comes back through cLogIn.
        cSBclsDC.GetLogInSysUsr(conFunctCallPwd, cLogIn)
    End Sub

    Public Sub GetCnnSysUsr(ByRef cnn As System.Data.Common.DbConnection)
        Dim cSBclsDC As Object = Nothing

        CreateSBclsDataConnect(cSBclsDC)
        cSBclsDC.GetCnnSysUsr(conFunctCallPwd, cnn)
    End Sub

    Public Sub CreateSmoServerObjSysUsr(ByRef srv As Microsoft.SqlServer.Management.Smo.Server)
        Dim cSBclsDC As Object = Nothing

        CreateSBclsDataConnect(cSBclsDC)
        cSBclsDC.CreateSmoServerObjSysUsr(conFunctCallPwd, srv)
    End Sub

    Public Sub CreateSBclsDataConnect(ByRef cDC As Object)
        Dim cAssm As System.Reflection.Assembly

        ' Loaded by name at run time, so this fails here if SBBaseLib cannot be found.
        cAssm = System.Reflection.Assembly.Load("SBBaseLib")
        ' CreateInstance gives Nothing for an unknown type name, making the caller's next call
        ' fail.
        cDC = cAssm.CreateInstance("SBBaseLib.clsDataConnect")
    End Sub
End Class
