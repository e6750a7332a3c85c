Imports System.Globalization

''' <summary>
''' Counts the trial in days from the first check; the first check's date is kept per application
''' in ActOAKFolder, in the .OAK file's encoding.
''' </summary>
Public Class TrialManager

    Public Function DaysRemaining(sAppName As String, iMaxDays As Integer) As Integer
        Dim sFile As String = IO.Path.Combine(ActOAKFolder, sAppName & ".TRL")
        Dim dFirst As Date
        If IO.File.Exists(sFile) Then
            'a damaged record counts as a trial that has ended
            Try
                dFirst = Date.ParseExact(EnDeCrypt(hex2ascii(Trim(IO.File.ReadAllText(sFile))), sAppName, 0), "yyyy-MM-dd", CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return 0
            End Try
        Else
            dFirst = Today
            IO.File.WriteAllText(sFile, EnDeCrypt(dFirst.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), sAppName, 1))
        End If
        Return Math.Max(0, Math.Min(iMaxDays, iMaxDays - CInt((Today - dFirst).TotalDays)))
    End Function

End Class
