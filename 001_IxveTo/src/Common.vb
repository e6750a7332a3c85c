Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

''' <summary>
''' State and helpers shared by the activation forms, ActivationKey and ActivationObject.
''' </summary>
Public Module Common

    Public strApplicationName As String = ""
    Public strDisplayName As String = ""
    Public strSupportPhone As String = ""
    Public strSupportEmail As String = ""
    Public intMaxUses As Integer
    Public sActKey As String = ""
    Public blnCanGo As Boolean
    Public bHideActCodeField As Boolean
    Public ActivationInfo As ActivationKey

    Public strMyName As String = ""
    Public strMyEmail As String = ""
    Public strMyCompany As String = ""
    Public strMySerial As String = ""
    Public strMyID As String = ""

    Public ActOAKFolder As String

    'position of the activation forms' centre, in twips
    Public intFormTop As Integer
    Public intFormLeft As Integer

    ''' <summary>The all-users documents folder (the user's documents where the platform has none).</summary>
    Public ReadOnly Property CommonDocuments As String
        Get
            CommonDocuments = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
            If CommonDocuments = "" Then CommonDocuments = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        End Get
    End Property

    Public Class HWKey
        ''' <summary>A stable id of this computer: 20 hex digits from its name, processor count and system.</summary>
        Public Shared ReadOnly Property UID As String
            Get
                Using md5 As MD5 = MD5.Create()
                    Dim hash As Byte() = md5.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName & "|" & Environment.ProcessorCount & "|" & Environment.OSVersion.Platform))
                    Return BitConverter.ToString(hash).Replace("-", "").Substring(0, 20)
                End Using
            End Get
        End Property
    End Class

    ''' <summary>
    ''' RC4 over the characters of sText keyed by sKey. Mode 1 returns the result as hex digits;
    ''' mode 0 returns the characters themselves (used on text that hex2ascii has decoded).
    ''' </summary>
    Public Function EnDeCrypt(sText As String, sKey As String, iMode As Integer) As String
        Dim s(255) As Integer
        Dim i, j, t As Integer
        For i = 0 To 255
            s(i) = i
        Next
        j = 0
        For i = 0 To 255
            j = (j + s(i) + Asc(sKey(i Mod sKey.Length))) Mod 256
            t = s(i) : s(i) = s(j) : s(j) = t
        Next
        Dim sb As New StringBuilder
        i = 0 : j = 0
        For Each c As Char In sText
            i = (i + 1) Mod 256
            j = (j + s(i)) Mod 256
            t = s(i) : s(i) = s(j) : s(j) = t
            Dim b As Integer = (AscW(c) And 255) Xor s((s(i) + s(j)) Mod 256)
            If iMode = 1 Then sb.Append(b.ToString("X2")) Else sb.Append(ChrW(b))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Turns each pair of hex digits back into one character.</summary>
    Public Function hex2ascii(sHex As String) As String
        Dim sb As New StringBuilder
        For i As Integer = 0 To Len(sHex) - 2 Step 2
            sb.Append(ChrW(Convert.ToInt32(sHex.Substring(i, 2), 16)))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Posts the SOAP envelope and returns the text of the result; "" on any failure.</summary>
    Public Function PostWebservice(sURL As String, sBody As String) As String
        Try
            Using wc As New WebClient
                wc.Headers(HttpRequestHeader.ContentType) = "text/xml; charset=ISO-8859-1"
                wc.Encoding = Encoding.GetEncoding("ISO-8859-1")
                Dim doc As New XmlDocument
                doc.LoadXml(wc.UploadString(sURL, sBody))
                Dim result As XmlNode = doc.SelectSingleNode("//*[local-name()='Body']/*[1]")
                Return If(result Is Nothing, "", Trim(result.InnerText))
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Sub OpenBrowser(sURL As String)
        Try
            If Environment.OSVersion.Platform = PlatformID.Unix Then
                'no shell opens an address here: the desktop's opener does
                Process.Start(New ProcessStartInfo("xdg-open", """" & sURL & """") With {.UseShellExecute = False})
            Else
                Process.Start(sURL)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ShowMessage(sText As String, bIsError As Boolean)
        MessageBox.Show(sText, strDisplayName, MessageBoxButtons.OK, If(bIsError, MessageBoxIcon.Error, MessageBoxIcon.Information))
    End Sub

    ''' <summary>Shows frm modally, centred on the position held in twips.</summary>
    Public Sub ShowAndPositionForm(frm As Form)
        frm.StartPosition = FormStartPosition.Manual
        frm.Left = CInt(intFormLeft / 1440 * 96) - frm.Width \ 2
        frm.Top = CInt(intFormTop / 1440 * 96) - frm.Height \ 2
        frm.ShowDialog()
    End Sub

End Module
