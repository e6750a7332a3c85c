''' <summary>
''' Asks for the user's details and serial number before an online activation.
''' OK fills the details; Exit leaves strMySerial empty.
''' </summary>
Public Class frmRegistration

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        strMyName = Trim(txtName.Text)
        strMyEmail = Trim(txtEmail.Text)
        strMyCompany = Trim(txtCompany.Text)
        strMySerial = Trim(txtSerial.Text)
        strMyID = HWKey.UID
        Me.Close()
    End Sub

    Private Sub cmdExit_Click(sender As Object, e As EventArgs) Handles cmdExit.Click
        strMySerial = ""
        Me.Close()
    End Sub

End Class
