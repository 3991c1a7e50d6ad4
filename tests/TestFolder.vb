Imports System.IO
Imports System.Text

''' <summary>
''' Base of the tests: a fresh folder for each test, removed afterwards with the module stopped.
''' Configure spells out every setting, because InitFVRecorder keeps earlier values for empty ones.
''' </summary>
Public MustInherit Class TestFolder
    Implements IDisposable

    Protected ReadOnly dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "talberel-tests", Guid.NewGuid().ToString("N"))).FullName

    Protected Function Configure(Optional ByVal compress As String = "1", Optional ByVal audioCodec As String = "Windows Media Audio Voice 9", Optional ByVal audioFormat As String = "16 kbps, 16 kHz, mono", Optional ByVal audioDevice As String = "virtual-audio-capturer", Optional ByVal debugFlag As String = "1") As Integer
        Return InitFVRecorder("test", "5", "300", compress, "Windows Media Video V7", audioCodec, audioFormat, audioDevice, Path.Combine(dir, "rec"), debugFlag, Path.Combine(dir, "log"))
    End Function

    Protected Function ReadLog() As String
        Return File.ReadAllText(Path.Combine(dir, "log", "fvreclog.txt"), Encoding.GetEncoding(932))
    End Function

    Protected Function ReadRecording(ByVal name As String) As String
        Return File.ReadAllText(Path.Combine(dir, "rec", name))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        FVRecStop()
        Directory.Delete(dir, True)
    End Sub

End Class
