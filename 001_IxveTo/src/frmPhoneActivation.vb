''' <summary>
''' Shows what support needs to issue a key by telephone or e-mail: the product and this computer's ID.
''' </summary>
Public Class frmPhoneActivation
    Inherits Form

    ''' <summary>
    ''' Built in code in New below. lblInfo reads the Common module's support fields when the form
    ''' is created, so those fields must already hold the product's details
    ''' (ActivationObject.IsActivated sets them before any form is shown).
    ''' </summary>
    Friend WithEvents lblInfo As Label
    Friend WithEvents txtComputerID As TextBox
    Friend WithEvents cmdClose As Button

    Public Sub New()
        lblInfo = New Label With {.Location = New Point(12, 12), .Size = New Size(400, 60),
            .Text = "To obtain an activation key for " & strDisplayName & " (" & strApplicationName & "), contact support and quote the Computer ID below." & vbNewLine &
                    " Phone: " & strSupportPhone & vbNewLine & " E-mail: " & strSupportEmail}
        ' Read-only, so the user can select and copy the ID but cannot edit it. HWKey.UID is
        ' computed from this computer each time it is read.
        txtComputerID = New TextBox With {.Name = "txtComputerID", .Location = New Point(12, 80), .Size = New Size(400, 20), .ReadOnly = True, .Text = HWKey.UID}
        cmdClose = New Button With {.Name = "cmdClose", .Text = "Close", .Location = New Point(337, 110), .Size = New Size(75, 27)}
        Controls.AddRange(New Control() {lblInfo, txtComputerID, cmdClose})
        ' Pressing Escape clicks cmdClose, which closes the form.
        CancelButton = cmdClose
        ClientSize = New Size(424, 149)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Text = strDisplayName & " Activation by Telephone or Email"
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

End Class
