Imports Scripting

Public Class ActivationKey


    Public Sub New()


        Dim tFo As New Scripting.FileSystemObject
        ActOAKFolder = IO.Path.Combine(CommonDocuments, "OBTEREL Tools")

        If Not tFo.FolderExists(ActOAKFolder) Then
            tFo.CreateFolder(ActOAKFolder)
        End If

        Me.CallWriteKeyOnKeySet = True

        tFo = Nothing

    End Sub

    Private mvarActive As Integer
    Private mvarKey As String
    Private mvarApp As String  'local copy

    Public Property SerialNumber As String
    Public Property IsOfflineActivation As Boolean

    Public Property CallWriteKeyOnKeySet As Boolean

    Public Property Key() As String
        Get
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax:  Debug.Print X.Key
            Key = mvarKey

        End Get
        Set(value As String)
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.Key = 5

            If value <> mvarKey Then
                mvarKey = value

                If CStr(mvarKey) <> "" Then
                    Active = -1
                End If


                If CallWriteKeyOnKeySet Then
                    WriteKey()
                End If

            End If


        End Set
    End Property

    Public ReadOnly Property CorrectKey() As String
        Get
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax:  Debug.Print X.CorrectKey
            CorrectKey = Common.HWKey.UID
        End Get
    End Property

    Public Property Active() As Integer
        Get
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax:  Debug.Print X.Active
            Active = mvarActive
        End Get
        Set(value As Integer)
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.Active = 5
            If value <> mvarActive Then
                mvarActive = value

            End If
        End Set
    End Property

    Public Property CurrentAppName() As String
        Get
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax:  Debug.Print X.CurrentAppName
            CurrentAppName = mvarApp
        End Get
        Set(value As String)
            'used when assigning a value to the property, on the left side of an assignment.
            'a new application name loads that application's activation information
            If UCase(value) <> UCase(mvarApp) Then
                mvarApp = value
                ReadKey(mvarApp)
            End If
        End Set
    End Property

    Sub WriteKey()
        'write the activation information to the application's .OAK file
        Dim F As New Scripting.FileSystemObject
        Dim a As Scripting.TextStream
        Dim sTmp As String = ""

        sTmp = IO.Path.Combine(ActOAKFolder, CurrentAppName & ".OAK")

        a = F.CreateTextFile(sTmp, True, False)

        a.WriteLine(EnDeCrypt("Active|" & Active & "|KEY|" & Key & "|q789", CurrentAppName, 1))

        If IsOfflineActivation Then
            a.WriteLine(EnDeCrypt("License|" & Key, CurrentAppName, 1))
        Else
            a.WriteLine(EnDeCrypt("License|" & SerialNumber, CurrentAppName, 1))
        End If

        a.Close()
        a = Nothing
    End Sub

    Sub ReadKey(AppName As String)

        'read the activation information from the application's .OAK file
        Dim F As New Scripting.FileSystemObject
        Dim a As Scripting.TextStream
        Dim sTmp As String = ""
        If F.FileExists(IO.Path.Combine(ActOAKFolder, CurrentAppName & ".OAK")) Then
            a = F.GetFile(IO.Path.Combine(ActOAKFolder, CurrentAppName & ".OAK")).OpenAsTextStream(IOMode.ForReading, Tristate.TristateFalse)
            sTmp = a.ReadLine()
            a.Close()
        End If

        Me.CallWriteKeyOnKeySet = False

        If Len(sTmp) = 0 Then
            Me.Key = ""
            Me.Active = 2

        Else
            sTmp = EnDeCrypt(hex2ascii(sTmp), CurrentAppName, 0)
            Dim arr() As String

            arr = Split(sTmp, "|")

            If UBound(arr) > 1 Then
                Me.Active = arr(1)
            Else
                Me.Active = ""
            End If


            If UBound(arr) > 3 Then
                Me.Key = arr(3)
            Else
                Me.Key = ""
            End If

        End If

        Me.CallWriteKeyOnKeySet = True

    End Sub


    Public Function KeyIsValid() As Boolean
        KeyIsValid = (Me.Key = Me.CorrectKey)
    End Function

End Class
