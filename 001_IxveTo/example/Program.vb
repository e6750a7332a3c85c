''' <summary>
''' Does what the add-in's CheckActivation does: creates the activation object late-bound, sets the
''' product's details and the form position, then prints UpdateAvailable and IsActivated.
''' </summary>
Module Program

    <STAThread>
    Sub Main()
        Dim objActv As Object = New IxveTo.ActivationObject
        ' a host window at Top 100, Left 200, 600 by 800 points: its centre in twips
        objActv.FormTopPosition = (100 * 20) + (600 * 10)
        objActv.FormLeftPosition = (200 * 20) + (800 * 10)
        objActv.ApplicationName = "QuasaVia2026"
        objActv.DisplayName = "BRIDEVIK Utilities"
        objActv.SupportEmailAddress = "support@utilities.example"
        objActv.SupportPhoneNumber = "555-010-0100 ext. 14"
        objActv.VersionNumberRev = "0"
        objActv.VersionNumberMinor = "0"
        objActv.VersionNumberMajor = "1"
        objActv.MaxUsesNumber = 30
        Console.WriteLine("UpdateAvailable: " & objActv.UpdateAvailable)
        Console.WriteLine("IsActivated: " & objActv.IsActivated)
    End Sub

End Module
