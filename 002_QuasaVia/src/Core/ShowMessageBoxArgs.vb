Imports System.Windows

Namespace Core
''' <summary>
''' Carries the message box inputs to Message.ShowMessage and returns the clicked button in Result,
''' so the caller reads the answer from the same object.
''' </summary>
Public Class ShowMessageBoxArgs
    Inherits EventArgs

#Region " Properties "

    Private _Message As String
    ''' <summary>
    ''' Gets or sets the message displayed in the MessageBox.
    ''' </summary>
    ''' <value>Message</value>
    ''' <returns>A String that specifies the message to display.</returns>
    Public Property Message() As String
        Get
            Return _Message
        End Get
        Set(ByVal value As String)
            _Message = value
        End Set
    End Property

    Private _Title As String
    ''' <summary>
    ''' Gets or sets the title of the MessageBox.
    ''' </summary>
    ''' <value>Title</value>
    ''' <returns>A String that specifies the title of the MessageBox.</returns>
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
        End Set
    End Property

    Private _Buttons As MessageBoxButtons
    ''' <summary>
    ''' Gets or sets the button(s) displayed in the MessageBox.
    ''' </summary>
    ''' <value>Buttons</value>
    ''' <returns>One of the MessageBoxButtons values. The default is OK.</returns>
    Public Property Buttons() As MessageBoxButtons
        Get
            Return _Buttons
        End Get
        Set(ByVal value As MessageBoxButtons)
            _Buttons = value
        End Set
    End Property

    Private _Icon As MessageBoxIcon
    ''' <summary>
    ''' Gets or sets the icon displayed in the MessageBox.
    ''' </summary>
    ''' <value>Icon</value>
    ''' <returns>One of the MessageBoxIcon values. The default is None.</returns>
    Public Property Icon() As MessageBoxIcon
        Get
            Return _Icon
        End Get
        Set(ByVal value As MessageBoxIcon)
            _Icon = value
        End Set
    End Property

    ''' <summary>
    ''' ShowMessage writes this after the box closes. Until then it holds what the constructor set.
    ''' </summary>
    Private _Result As DialogResult
    ''' <summary>
    ''' Gets or sets the dialog box result from the MessageBox. 
    ''' </summary>
    ''' <value>Result</value>
    ''' <returns>One of the DialogResult values.</returns>
    Public Property Result() As DialogResult
        Get
            Return _Result
        End Get
        Set(ByVal value As DialogResult)
            _Result = value
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Displays a message box in front of the specified owner window, using the 
    ''' specified message, title bar caption, buttons, and icon. This is also usefule if you wish to work with the dialog results.
    ''' </summary>
    ''' <param name="message">A String to display in the MessageBox</param>
    ''' <param name="title">A String giving the title of the MessageBox</param>
    ''' <param name="buttons">One of the MessageBoxButtons values. The default is OK.</param>
    ''' <param name="icon">One of the MessageBoxIcon values. The default is None.</param>
    Public Sub New(ByVal message As String,
                   ByVal title As String,
                   ByVal buttons As MessageBoxButtons,
                   ByVal icon As MessageBoxIcon)
        ' Assignments
        Me.Title = title
        Me.Buttons = buttons
        Me.Icon = icon
        ' Stays None until ShowMessage sets it, so None means no box was answered.
        Me.Result = DialogResult.None

        Me.Message = message
    End Sub

#End Region
End Class
End Namespace
