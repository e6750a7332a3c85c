' Stand-in for the Windows Script Runtime's Scripting library (scrrun.dll), which is COM and not to be had
' here: the members ActivationKey calls, doing the real file work with System.IO.
Imports System.IO

Namespace Scripting

    Public Enum IOMode
        ForReading = 1
    End Enum

    Public Enum Tristate
        TristateFalse = 0
    End Enum

    Public Class FileSystemObject

        Public Function FolderExists(folderSpec As String) As Boolean
            Return Directory.Exists(folderSpec)
        End Function

        Public Sub CreateFolder(path As String)
            Directory.CreateDirectory(path)
        End Sub

        Public Function FileExists(fileSpec As String) As Boolean
            Return IO.File.Exists(fileSpec)
        End Function

        ''' <summary>An ANSI text file, as ActivationKey asks for (unicode False).</summary>
        Public Function CreateTextFile(fileName As String, Optional overwrite As Boolean = True, Optional unicode As Boolean = False) As TextStream
            If Not overwrite AndAlso IO.File.Exists(fileName) Then Throw New IOException("File already exists: " & fileName)
            Return New TextStream(New StreamWriter(fileName, False, Text.Encoding.Default))
        End Function

        Public Function GetFile(filePath As String) As File
            If Not IO.File.Exists(filePath) Then Throw New FileNotFoundException("File not found", filePath)
            Return New File(filePath)
        End Function

    End Class

    Public Class File

        Private ReadOnly _path As String

        Friend Sub New(path As String)
            _path = path
        End Sub

        Public Function OpenAsTextStream(Optional ioMode As IOMode = IOMode.ForReading, Optional format As Tristate = Tristate.TristateFalse) As TextStream
            Return New TextStream(New StreamReader(_path, Text.Encoding.Default))
        End Function

    End Class

    Public Class TextStream

        Private ReadOnly _reader As TextReader
        Private ReadOnly _writer As TextWriter

        Friend Sub New(reader As TextReader)
            _reader = reader
        End Sub

        Friend Sub New(writer As TextWriter)
            _writer = writer
        End Sub

        Public Sub WriteLine(Optional text As String = "")
            _writer.WriteLine(text)
        End Sub

        ''' <summary>Reads one line; at the end of the stream it returns "" (where the COM library would raise).</summary>
        Public Function ReadLine() As String
            Return If(_reader.ReadLine(), "")
        End Function

        Public Sub Close()
            If _reader IsNot Nothing Then _reader.Dispose()
            If _writer IsNot Nothing Then _writer.Dispose()
        End Sub

    End Class

End Namespace
