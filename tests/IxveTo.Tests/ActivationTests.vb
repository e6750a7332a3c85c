Imports System.IO
Imports System.Globalization

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' These tests drive the activation object end to end through its windows. Each test builds the
''' object as the add-in does, scripts the modal forms it opens, and then checks IsActivated, the
''' titles of the windows shown in order, and the files left in the shared tools folder. Each test
''' instance gets a random application name, so its .OAK key file and .TRL trial record are its own,
''' and Dispose deletes every file carrying that name. The tests run one at a time because they
''' share that folder, the module fields strMySerial and strMyID, and, in one test, the process's
''' PATH.
''' </summary>
Public Class ActivationTests
    Implements IDisposable

    Private Const Title As String = "BRIDEVIK Utilities Activation"
    ''' <summary>
    ''' A new class instance is made for each test, so each test gets its own random name and, with
    ''' it, its own key and trial files.
    ''' </summary>
    Private ReadOnly _app As String = "IxveToTest" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly _folder As String = Path.Combine(CommonDocuments, "OBTEREL Tools")

    ''' <summary>Set up as the add-in's CheckActivation and the example set it.</summary>
    Private Function NewActivationObject() As Object
        Dim objActv As Object = New ActivationObject
        ' These positions are in twips, 15 to a pixel at 96 dpi: 8000 and 12000 come to about 533
        ' and 800 pixels, the centre that the first test measures.
        objActv.FormTopPosition = 8000
        objActv.FormLeftPosition = 12000
        objActv.ApplicationName = _app
        objActv.DisplayName = "BRIDEVIK Utilities"
        objActv.SupportEmailAddress = "support@utilities.example"
        objActv.SupportPhoneNumber = "555-010-0100 ext. 14"
        objActv.MaxUsesNumber = 30
        Return objActv
    End Function

    Private Function OakFile() As String
        Return Path.Combine(_folder, _app & ".OAK")
    End Function

    Private Shared Sub FillRegistration(f As frmRegistration)
        f.txtName.Text = "Ann Lee"
        f.txtEmail.Text = "ann@example.com"
        f.txtCompany.Text = "Lee & Co"
        f.txtSerial.Text = "SER-12345"
        f.cmdOK.PerformClick()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each sFile As String In Directory.GetFiles(_folder, _app & ".*")
            File.Delete(sFile)
        Next
    End Sub

    <Fact>
    Public Sub FirstRunShowsTheTrialWhereTheHostSaysAndActivateLaterLetsTheUserIn()
        Dim days As String = "", centre As Point
        Dim objActv As Object = NewActivationObject()
        ' The handler receives the activation window once it is shown. Clicking Activate Later
        ' during the trial is what makes IsActivated return True.
        Using script As New ModalScript(Sub(f As frmActivation)
                                            days = f.lblUsesRemaining.Text
                                            centre = New Point(f.Left + f.Width \ 2, f.Top + f.Height \ 2)
                                            f.cmdLater.PerformClick()
                                        End Sub)
            ' No update server can be reached here, so the object reports Not Connected.
            Assert.Equal("Not Connected", objActv.UpdateAvailable)
            Assert.True(objActv.IsActivated)
            Assert.Equal({Title}, script.Titles)
        End Using
        ' With no trial record yet, all 30 days of MaxUsesNumber remain.
        Assert.Equal("30", days)
        Assert.InRange(centre.X, 798, 802) '12000 twips = 800 pixels at 96 dpi
        ' 8000 twips / 15 = 533.3 pixels, so the window's vertical centre must fall within 2 of
        ' 533.
        Assert.InRange(centre.Y, 531, 535)
        ' Getting in on the trial writes no key file.
        Assert.False(File.Exists(OakFile()))
    End Sub

    <Fact>
    Public Sub WhenNoTrialDaysRemainActivateLaterIsDisabledAndClosingRefuses()
        Directory.CreateDirectory(_folder)
        ' The trial record is written the way TrialManager reads it and says the trial started 40
        ' days ago, which gives 30 − 40, kept at 0 days.
        File.WriteAllText(Path.Combine(_folder, _app & ".TRL"), EnDeCrypt(Today.AddDays(-40).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), _app, 1))
        Dim laterEnabled As Boolean = True, days As String = ""
        Using script As New ModalScript(Sub(f As frmActivation)
                                            laterEnabled = f.cmdLater.Enabled
                                            days = f.lblUsesRemaining.Text
                                            ' Once Activate Later is disabled, closing is the only
                                            ' way out, and it leaves the object unactivated.
                                            f.Close()
                                        End Sub)
            Assert.False(NewActivationObject().IsActivated)
        End Using
        Assert.False(laterEnabled)
        Assert.Equal("0", days)
    End Sub

    <Fact>
    Public Sub AWrongKeyShowsTheFailureAndKeepsTheWindowOpen()
        Dim stillOpen As Boolean
        Using script As New ModalScript(Sub(f As frmActivation)
                                            ' A key that fails the check brings up a message box
                                            ' titled with the display name, and the activation
                                            ' window stays open behind it.
                                            f.txtActivationKey.Text = "0123456789ABCDEF"
                                            f.cmdEnterKey.PerformClick()
                                            stillOpen = f.Visible
                                            f.Close()
                                        End Sub)
            Assert.False(NewActivationObject().IsActivated)
            Assert.Equal({Title, "BRIDEVIK Utilities"}, script.Titles)
        End Using
        Assert.True(stillOpen)
        Assert.False(File.Exists(OakFile()))
    End Sub

    <Fact>
    Public Sub ActivateNowPostsTheRegistrationAndWithNoServerFailsWritingNothing()
        Using script As New ModalScript(Sub(f As frmActivation)
                                            ' Activate Now first opens the registration form,
                                            ' which FillRegistration fills and confirms. With no
                                            ' server the post fails, which shows up as the third
                                            ' window, and no key file is written.
                                            f.cmdAutoActivate.PerformClick()
                                            f.Close()
                                        End Sub,
                                        AddressOf FillRegistration)
            Assert.False(NewActivationObject().IsActivated)
            Assert.Equal({Title, "Registration", "BRIDEVIK Utilities"}, script.Titles)
        End Using
        ' The registration details stay in the module fields even though activation failed, and
        ' the ID is this computer's hardware key.
        Assert.Equal("SER-12345", strMySerial)
        Assert.Equal(HWKey.UID, strMyID)
        Assert.False(File.Exists(OakFile()))
    End Sub

    <Fact>
    Public Sub ASerialTypedAsKeyOpensTheRegistrationAndItsExitPostsNothing()
        Using script As New ModalScript(Sub(f As frmActivation)
                                            ' Text shaped like a serial rather than a key opens
                                            ' the registration form instead of failing as a wrong
                                            ' key.
                                            f.txtActivationKey.Text = "ABCD-1234"
                                            f.cmdEnterKey.PerformClick()
                                            f.Close()
                                        End Sub,
                                        Sub(f As frmRegistration)
                                            f.txtSerial.Text = "SER-12345"
                                            f.cmdExit.PerformClick()
                                        End Sub)
            Assert.False(NewActivationObject().IsActivated)
            'no failure message: nothing was posted
            Assert.Equal({Title, "Registration"}, script.Titles)
        End Using
        ' After Exit the module's serial reads empty, even though a serial was typed.
        Assert.Equal("", strMySerial)
    End Sub

    <Fact>
    Public Sub ObtainViaInternetOpensTheActivationPageWithTheDetails()
        'a stand-in browser on the PATH records the address it is asked to open
        Dim bin As String = Path.Combine(Path.GetTempPath(), "ixveto-browser")
        Dim opened As String = Path.Combine(bin, "opened.txt")
        Directory.CreateDirectory(bin)
        File.Delete(opened)
        ' The script writes its first argument to opened.txt. The test relies on the address being
        ' handed to an xdg-open found on PATH.
        File.WriteAllText(Path.Combine(bin, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" > """ & opened & """" & vbLf)
        ' chmod makes the script executable, so this test needs a Unix-like system.
        Process.Start("chmod", "+x """ & Path.Combine(bin, "xdg-open") & """").WaitForExit()
        Dim searchPath As String = Environment.GetEnvironmentVariable("PATH")
        ' The folder is prepended with the Unix separator so that this xdg-open is found before
        ' any real one.
        Environment.SetEnvironmentVariable("PATH", bin & ":" & searchPath)
        Try
            Using script As New ModalScript(Sub(f As frmActivation)
                                                f.cmdActViaInternet.PerformClick()
                                                f.Close()
                                            End Sub,
                                            AddressOf FillRegistration)
                Assert.False(NewActivationObject().IsActivated)
                Assert.Equal({Title, "Registration"}, script.Titles)
            End Using
            ' The browser is started without waiting, so the test polls for the file for up to 50
            ' × 100 ms = 5 seconds.
            For i As Integer = 1 To 50
                If File.Exists(opened) Then Exit For
                Threading.Thread.Sleep(100)
            Next
        Finally
            ' PATH is restored even when an assertion fails, because later tests share this
            ' process.
            Environment.SetEnvironmentVariable("PATH", searchPath)
        End Try
        Dim url As String = File.ReadAllText(opened).Trim()
        ' This checks that the registration details, this computer's ID and the test's app name
        ' reach the page address as typed, spaces included.
        Assert.StartsWith("https://www.obterel.example/productActivation/svc/index.php?name=Ann Lee&email=ann@example.com", url)
        Assert.Contains("&serial=SER-12345&ID=" & HWKey.UID & "&product=" & _app & "&src=web", url)
    End Sub

    <Fact>
    Public Sub ObtainViaTelephoneShowsThisComputersIdAndTheSupportContacts()
        Dim shown As String = ""
        Using script As New ModalScript(Sub(f As frmActivation)
                                            f.cmdActViaPhone.PerformClick()
                                            f.Close()
                                        End Sub,
                                        Sub(f As frmPhoneActivation)
                                            ' The text of every control is joined with | so that
                                            ' the ID and the contacts can be found without knowing
                                            ' which control holds each.
                                            shown = String.Join("|", f.Controls.Cast(Of Control).Select(Function(c) c.Text))
                                            f.cmdClose.PerformClick()
                                        End Sub)
            Assert.False(NewActivationObject().IsActivated)
            ' Two windows appear: the activation window and the telephone form.
            Assert.Equal(2, script.Titles.Count)
        End Using
        Assert.Contains(HWKey.UID, shown)
        Assert.Contains("555-010-0100 ext. 14", shown)
        Assert.Contains("support@utilities.example", shown)
    End Sub

    <Fact>
    Public Sub AKeyFileWithoutThisComputersKeyIsNotAccepted()
        'another machine's key
        Dim other As New ActivationKey With {.CurrentAppName = _app}
        ' Setting Key writes the .OAK file at once, as the next test reads back, and this key was
        ' not made for this computer.
        other.Key = "0123456789ABCDEFGHIJ"
        ' With no handlers the activation window is still shown once, and the stored key is not
        ' accepted.
        Using script As New ModalScript()
            Assert.False(NewActivationObject().IsActivated)
            Assert.Equal({Title}, script.Titles)
        End Using
        'a damaged file
        File.WriteAllText(OakFile(), "not a key file" & vbNewLine)
        Using script As New ModalScript()
            Assert.False(NewActivationObject().IsActivated)
            Assert.Equal({Title}, script.Titles)
        End Using
    End Sub

    <Fact>
    Public Sub TheKeyFileRoundTripsInItsOwnEncoding()
        Dim written As New ActivationKey With {.CurrentAppName = _app}
        written.SerialNumber = "SER-12345"
        written.Key = "0123456789ABCDEFGHIJ"
        ' The key file has two lines: the key, not in plain text, and the hex of the encrypted
        ' License|serial entry, which EnDeCrypt with 0 gives back as plain text.
        Dim lines As String() = File.ReadAllLines(OakFile())
        Assert.Equal(2, lines.Length)
        Assert.DoesNotContain("0123456789ABCDEFGHIJ", lines(0))
        Assert.Equal("License|SER-12345", EnDeCrypt(hex2ascii(lines(1)), _app, 0))

        Dim read As New ActivationKey With {.CurrentAppName = _app}
        Assert.Equal("0123456789ABCDEFGHIJ", read.Key)
        ' Active reads -1, VB's True as an integer, for a key read from the file. KeyIsValid still
        ' fails because the key was not made for this computer.
        Assert.Equal(-1, read.Active)
        Assert.False(read.KeyIsValid())
    End Sub

    <Fact>
    Public Sub TheTrialCountsDaysFromTheFirstCheckAndStopsAtZero()
        Dim unused As New ActivationKey 'sets the activation folder
        Dim trial As New TrialManager
        Dim record As String = Path.Combine(_folder, _app & ".TRL")
        ' The first check starts the trial today and gives all 30 days, and a second check on the
        ' same day still gives 30.
        Assert.Equal(30, trial.DaysRemaining(_app, 30))
        Assert.Equal(30, trial.DaysRemaining(_app, 30))
        File.WriteAllText(record, EnDeCrypt(Today.AddDays(-12).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), _app, 1))
        ' A trial started 12 days ago gives 30 − 12 = 18.
        Assert.Equal(18, trial.DaysRemaining(_app, 30))
        File.WriteAllText(record, EnDeCrypt(Today.AddDays(-31).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), _app, 1))
        ' A trial started 31 days ago would give 30 − 31 = −1, which is returned as 0.
        Assert.Equal(0, trial.DaysRemaining(_app, 30))
        File.WriteAllText(record, "damaged")
        ' A record that cannot be read gives 0 rather than a fresh trial.
        Assert.Equal(0, trial.DaysRemaining(_app, 30))
    End Sub

End Class
