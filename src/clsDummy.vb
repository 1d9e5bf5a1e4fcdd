Option Strict On
Option Explicit On

''' <summary>
''' Exposed to COM through ComClass; its only action is a message box.
''' </summary>
<ComClass()> Public Class clsDummy

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub DummySub()
        MsgBox("Dummy", MsgBoxStyle.OkOnly)
    End Sub
End Class
