Friend Class frmLogin

    ' Shows the logon box and returns True once g_pSession holds a logged-on session, or False
    ' when the user cancels.
    Public Function Login() As Boolean
        Login = (Me.ShowDialog() = System.Windows.Forms.DialogResult.OK)
    End Function

    Public Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        On Error GoTo C_Login_Error
        Dim pSession As New TRIPCOMLib.TdbSession

        pSession.Login(txtUserName.Text, txtPassword.Text)
        g_pSession = pSession
        Me.DialogResult = System.Windows.Forms.DialogResult.OK

        Exit Sub
' A refused logon leaves the box open, so the user can try again.
C_Login_Error:

        MsgBox("Error #" & GetErrCode() & ": " & Err.Description, MsgBoxStyle.Exclamation, "Error")
        txtPassword.Focus()
        Exit Sub

    End Sub
End Class
