' Stand-in for the host's part: what Microsoft Project and Add-in Express do when they load the add-in.
' It makes the Project stand-in with a small schedule, creates AddinModule, hands it the host, raises
' WindowActivate, then clicks the ribbon button whose caption is given on the command line and keeps a
' message loop while the window that it opened is open.
Imports AddinExpress.MSO
Imports Microsoft.Office.Interop.MSProject
Imports System.Windows.Threading

Module Program

    <STAThread>
    Function Main(args As String()) As Integer
        Dim caption As String = If(args.Length > 0, String.Join(" ", args), "About / Help")
        Try
            RunHost(caption)
            Return 0
        Catch ex As Exception
            ' Mono has no WPF: the add-in's windows (and the module that holds them) cannot load here.
            Console.WriteLine("The add-in stopped: " & ex.GetType().Name & ": " & ex.Message)
            If TypeOf ex Is TypeLoadException OrElse ex.ToString().Contains("PresentationFramework") Then
                Console.WriteLine("WPF (PresentationFramework) cannot load on this machine; on a machine with WPF the add-in runs.")
            End If
            Return 1
        End Try
    End Function

    Private Sub RunHost(caption As String)
        Dim app As New Application
        Dim prj = app.Projects.Add("Example.mpp")
        Dim design = prj.Tasks.Add("Design")
        design.Duration = 5 * 480
        Dim build = prj.Tasks.Add("Build")
        build.Duration = 10 * 480
        build.TaskDependencies.Add(design, PjTaskLinkType.pjFinishToStart, 0)

        Dim addin As New QuasaVia.AddinModule With {.HostApplication = app}
        Dim parts = addin.GetContainer().Components.Cast(Of Object)()
        parts.OfType(Of ADXProjectAppEvents)().First().RaiseWindowActivate(app.ActiveWindow)
        Dim button = parts.OfType(Of ADXRibbonButton)().FirstOrDefault(Function(b) b.Caption = caption)
        If button Is Nothing Then
            Console.WriteLine("No ribbon button has the caption """ & caption & """.")
            Return
        End If
        If Not button.Enabled Then
            Console.WriteLine("""" & caption & """ is disabled; Project does not click a disabled button.")
            Return
        End If
        Console.WriteLine("Clicking """ & caption & """")
        button.RaiseOnClick()
        RunMessageLoop(addin)
    End Sub

    ''' <summary>Project keeps a message loop: it runs while a window that the add-in opened is open.</summary>
    Private Sub RunMessageLoop(addin As QuasaVia.AddinModule)
        Dim shown = addin.ViewWindowManager.AllForms.OfType(Of System.Windows.Window)().FirstOrDefault()
        If shown Is Nothing Then Return
        Dim frame As New DispatcherFrame()
        AddHandler shown.Closed, Sub() frame.Continue = False
        Dispatcher.PushFrame(frame)
    End Sub

End Module
