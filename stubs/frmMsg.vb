' Stand-ins for the Fits library's message forms: a small window with the message, shown
' without blocking the caller.
Public Class frmMsg
    Inherits Form

    Protected Sub New(ByVal psMessage As String, ByVal psTitle As String)
        Text = psTitle
        ClientSize = New Size(300, 80)
        Controls.Add(New Label() With {.Text = psMessage, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
    End Sub

    ' The form closes itself after piSeconds.
    Public Shared Sub ShowMsg(ByVal psMessage As String, ByVal piSeconds As Integer, ByVal pbModal As Boolean)
        Dim oForm As New frmMsg(psMessage, Application.ProductName)
        Dim oTimer As New Timer() With {.Interval = piSeconds * 1000, .Enabled = True}
        AddHandler oTimer.Tick, Sub()
                                    oTimer.Dispose()
                                    oForm.Close()
                                End Sub
        oForm.Show()
    End Sub
End Class

Public Class frmSure
    Inherits frmMsg

    Private Sub New(ByVal psMessage As String, ByVal psTitle As String)
        MyBase.New(psMessage, psTitle)
    End Sub

    Public Overloads Shared Sub ShowMsg(ByVal psMessage As String, ByVal psTitle As String, ByVal pbModal As Boolean)
        Call New frmSure(psMessage, psTitle).Show()
    End Sub
End Class
