''' <summary>
''' The entry point a host application creates (late-bound): it sets the product's details and
''' the form position, then reads UpdateAvailable and IsActivated.
''' </summary>
Public Class ActivationObject

    'centre of the activation forms, in twips
    Public Property FormTopPosition As Integer
    Public Property FormLeftPosition As Integer
    Public Property ApplicationName As String = ""
    Public Property DisplayName As String = ""
    Public Property SupportEmailAddress As String = ""
    Public Property SupportPhoneNumber As String = ""
    Public Property VersionNumberRev As String = ""
    Public Property VersionNumberMinor As String = ""
    Public Property VersionNumberMajor As String = ""
    Public Property MaxUsesNumber As Integer

    ''' <summary>No update service is named, so the answer is always "Not Connected".</summary>
    Public ReadOnly Property UpdateAvailable As String
        Get
            Return "Not Connected"
        End Get
    End Property

    ''' <summary>
    ''' True when this computer's key is stored; otherwise the activation form decides.
    ''' </summary>
    Public ReadOnly Property IsActivated As Boolean
        Get
            blnCanGo = False
            strApplicationName = ApplicationName
            strDisplayName = DisplayName
            strSupportEmail = SupportEmailAddress
            strSupportPhone = SupportPhoneNumber
            intMaxUses = MaxUsesNumber
            intFormTop = FormTopPosition
            intFormLeft = FormLeftPosition
            ActivationInfo = New ActivationKey
            Try
                ActivationInfo.CurrentAppName = ApplicationName
                If ActivationInfo.KeyIsValid() Then Return True
            Catch ex As Exception
                'a damaged key file holds no key: the form below decides, and a key it accepts is written
                ActivationInfo.CallWriteKeyOnKeySet = True
            End Try
            ShowAndPositionForm(New frmActivation)
            Return blnCanGo
        End Get
    End Property

End Class
