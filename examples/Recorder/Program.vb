''' <summary>
''' Records the screen as a caller of TALBEREL does: Recorder.exe SETTINGS NAME SECONDS reads the
''' settings file, configures the recorder, records NAME for SECONDS and stops.
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        Dim settings As Specialized.NameValueCollection = FVReadFileAsNameValueCollection(args(0))

        Dim result As Integer = InitFVRecorder(settings("appname"), settings("framerate"), settings("bitrate"), settings("compress"),
                                               settings("videocodec"), settings("audiocodec"), settings("audiocodecformat"), settings("audiodevice"),
                                               settings("recdir"), settings("debug"), settings("logdir"))
        Console.WriteLine("InitFVRecorder: " & result)
        If result <> 0 Then Return 1

        result = FVRecStart(args(1))
        Console.WriteLine("FVRecStart: " & result)
        If result <> 0 Then Return 1
        Threading.Thread.Sleep(CInt(args(2)) * 1000)
        result = FVRecStop()
        Console.WriteLine("FVRecStop: " & result)

        Console.WriteLine("Recording: " & IO.Path.Combine(settings("recdir"), args(1) & If(fvInt(settings("compress")) = 0, ".avi", ".wmv")))
        Return result
    End Function

End Module
