<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmRegistration
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.lblName = New Label With {.Text = "Name:", .Location = New Point(12, 15), .AutoSize = True}
        Me.txtName = New TextBox With {.Name = "txtName", .Location = New Point(110, 12), .Size = New Size(250, 20), .TabIndex = 0}
        Me.lblEmail = New Label With {.Text = "E-mail:", .Location = New Point(12, 41), .AutoSize = True}
        Me.txtEmail = New TextBox With {.Name = "txtEmail", .Location = New Point(110, 38), .Size = New Size(250, 20), .TabIndex = 1}
        Me.lblCompany = New Label With {.Text = "Company:", .Location = New Point(12, 67), .AutoSize = True}
        Me.txtCompany = New TextBox With {.Name = "txtCompany", .Location = New Point(110, 64), .Size = New Size(250, 20), .TabIndex = 2}
        Me.lblSerial = New Label With {.Text = "Serial Number:", .Location = New Point(12, 93), .AutoSize = True}
        Me.txtSerial = New TextBox With {.Name = "txtSerial", .Location = New Point(110, 90), .Size = New Size(250, 20), .TabIndex = 3}
        Me.cmdOK = New Button With {.Name = "cmdOK", .Text = "OK", .Location = New Point(204, 122), .Size = New Size(75, 27), .TabIndex = 4}
        Me.cmdExit = New Button With {.Name = "cmdExit", .Text = "Exit", .Location = New Point(285, 122), .Size = New Size(75, 27), .TabIndex = 5}
        Me.Controls.AddRange(New Control() {lblName, txtName, lblEmail, txtEmail, lblCompany, txtCompany, lblSerial, txtSerial, cmdOK, cmdExit})
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdExit
        Me.ClientSize = New Size(374, 161)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRegistration"
        Me.Text = "Registration"
    End Sub

    Friend WithEvents lblName As Label
    Friend WithEvents txtName As TextBox
    Friend WithEvents lblEmail As Label
    Friend WithEvents txtEmail As TextBox
    Friend WithEvents lblCompany As Label
    Friend WithEvents txtCompany As TextBox
    Friend WithEvents lblSerial As Label
    Friend WithEvents txtSerial As TextBox
    Friend WithEvents cmdOK As Button
    Friend WithEvents cmdExit As Button
End Class
