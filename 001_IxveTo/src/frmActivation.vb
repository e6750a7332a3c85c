Imports System.Windows.Forms
''' <summary>
''' OBTEREL Tools Activation Module 
''' This module adds activation for OBTEREL Tools enabled
''' applications.
''' </summary>
''' <remarks></remarks>
''' 
Public Class frmActivation

    Private intUses As Integer

    Public Sub GetUsesRemaining()
        'show the users the number of uses remaining
        Dim Trial As New TrialManager

        Dim DR As Integer
        DR = Trial.DaysRemaining(strApplicationName, intMaxUses)

        lblUsesRemaining.Text = DR
        lblUsesRemaining.Refresh()

        'can he wait to activate later.. or does he need to enter the influence activation key..
        If DR = 0 Then
            cmdLater.Enabled = False


        End If
    End Sub


    Private Sub cmdEnterKey_Click(sender As Object, e As EventArgs) Handles cmdEnterKey.Click
        'attempt to activate the software with the entered key
        sActKey = Trim(txtActivationKey.Text)

        If Len(sActKey) = 9 And InStr(sActKey, "-") > 0 Then
            txtActivationKey.Text = ""
            RunActivate()
            Return
        End If

        If EnDeCrypt(Strings.Right(HWKey.UID, 10), LCase(strApplicationName), 1) = sActKey Then

            ActivationInfo.IsOfflineActivation = True
            ActivationInfo.Key = ActivationInfo.CorrectKey

            blnCanGo = True     'set a flag to enable the user to enter the software

            Me.Close()
        Else
            ShowMessage("Activation failed. Please contact us by:" & vbNewLine &
                        " Phone:" & strSupportPhone & ", or" & vbNewLine &
                        " E-mail:" & strSupportEmail, True)
        End If

    End Sub

    Private Sub cmdActViaInternet_Click(sender As Object, e As EventArgs) Handles cmdActViaInternet.Click
        'this permits the user to activate the software via the internet and without typing the activation key
        'once the user has filled in the registration form, we open the activation web page with their details
        'to request the activation key... we use the internet via https for this....  for added security.
        Dim frm As New frmRegistration
        ShowAndPositionForm(frm)

        'check that they actually completed the registration form....
        If strMySerial <> "" Then
            OpenBrowser("https://www.obterel.example/productActivation/svc/index.php?name=" & strMyName & "&email=" & strMyEmail & "&company=" & strMyCompany & "&serial=" & strMySerial & "&ID=" & HWKey.UID & "&product=" & strApplicationName & "&src=web")

        End If
    End Sub

    Private Sub cmdActViaPhone_Click(sender As Object, e As EventArgs) Handles cmdActViaPhone.Click
        'this permits the user to activate the software via the telephone by generating an activation key
        'that the user will then cut and paste into the key window on the next screeen then press the enter
        'this is used when the user does not have any form of internet connection at al;
        ShowAndPositionForm(New frmPhoneActivation())

    End Sub

    Private Sub cmdAutoActivate_Click(sender As Object, e As EventArgs) Handles cmdAutoActivate.Click
        RunActivate()

    End Sub

    Private Sub RunActivate()
        'obtain activation for this purpose.. have to do it by reading an on-line authority via web-server...
        Dim frm As New frmRegistration
        strMySerial = ""
        ShowAndPositionForm(frm)


        If strMySerial <> "" Then       'mySerial will equal "" if the form was exited using the exit button...

            Dim strURL As String = "https://www.obterel.example/productActivation/svc/soap_server.php"

            Dim strToSend As String = "<?xml version=""1.0"" encoding=""ISO-8859-1""?>
<SOAP-ENV:Envelope
SOAP-ENV:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/""
xmlns:SOAP-ENV=""http://schemas.xmlsoap.org/soap/envelope/""
xmlns:xsd=""http://www.w3.org/2001/XMLSchema""
xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""
xmlns:SOAP-ENC=""http://schemas.xmlsoap.org/soap/encoding/""
xmlns:si=""http://soapinterop.org/xsd"">
<SOAP-ENV:Body>
<ns1:authenticate xmlns:ns1=""http://testuri.org"">
<name xsi:type=""xsd:string"">" & strMyName & "</name><email xsi:type=""xsd:string"">" & strMyEmail & "</email>
<company xsi:type=""xsd:string"">" & strMyCompany & "</company>
<serial xsi:type=""xsd:string"">" & strMySerial & "</serial>
<uID xsi:type=""xsd:string"">" & strMyID & "</uID>
<product xsi:type=""xsd:string"">" & strApplicationName & "</product>
<type xsi:type=""xsd:string"">svc</type>
</ns1:authenticate>
</SOAP-ENV:Body>
</SOAP-ENV:Envelope>"



            If PostWebservice(strURL, strToSend) = "TRUE" Then

                ActivationInfo.IsOfflineActivation = False

                ActivationInfo.SerialNumber = strMySerial
                ActivationInfo.Key = ActivationInfo.CorrectKey

                blnCanGo = True     'set a flag to enable the user to enter the software

                Me.Close()
            Else
                ShowMessage("Activation failed. Please contact us by:" & vbNewLine &
                         " Phone:" & strSupportPhone & ", or" & vbNewLine &
                         " E-mail:" & strSupportEmail, True)
            End If
        End If
    End Sub

    Private Sub frmActivation_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = strDisplayName & " Activation"
        GetUsesRemaining()

        If bHideActCodeField Then
            txtActivationKey.Text = "License Terminated"
            txtActivationKey.Font = New Font(txtActivationKey.Font.FontFamily, txtActivationKey.Font.Size, FontStyle.Bold)
            cmdActViaInternet.Enabled = False
            Return
        End If

    End Sub

    Private Sub cmdLater_Click(sender As Object, e As EventArgs) Handles cmdLater.Click
        blnCanGo = True
        Me.Close()

    End Sub

End Class
