''' <summary>The group box that frames each step of the activation form.</summary>
Public Class BorderedGroupBox
    Inherits GroupBox
End Class
