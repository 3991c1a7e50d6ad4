Imports System.IO
Imports Xunit

Public Class RecorderTests
    Inherits TestFolder

    ''' <summary>
    ''' Xlib calls used only to read the width and height of screen 0 on the display that DISPLAY
    ''' names, for comparison with the recorded region.
    ''' </summary>
    Private Declare Function XOpenDisplay Lib "libX11" (ByVal name As IntPtr) As IntPtr
    Private Declare Function XDisplayWidth Lib "libX11" (ByVal display As IntPtr, ByVal screen As Integer) As Integer
    Private Declare Function XDisplayHeight Lib "libX11" (ByVal display As IntPtr, ByVal screen As Integer) As Integer
    Private Declare Function XCloseDisplay Lib "libX11" (ByVal display As IntPtr) As Integer

    <Fact>
    Public Sub ConfigureCreatesTheFoldersAndAcceptsTheSettings()
        Dim recDir As String = Path.Combine(dir, "a", "b", "rec")
        ' The rec folder sits under two folders that do not exist yet, so the test checks that the
        ' whole chain is created.
        Assert.Equal(0, InitFVRecorder("test", "5", "300", "1", "", "", "", "", recDir, "1", Path.Combine(dir, "log")))
        Assert.True(Directory.Exists(recDir))
        ' The log line gives the recording folder with a trailing separator added.
        Assert.Contains("初期化に成功しました。出力先=" & recDir & Path.DirectorySeparatorChar, ReadLog())
    End Sub

    <Fact>
    Public Sub ConfigureRejectsANegativeFrameRateOrCompress()
        ' A negative frame rate (second argument) or compress value (fourth argument) makes
        ' InitFVRecorder return -1.
        Assert.Equal(-1, InitFVRecorder("test", "-1", "300", "1", "", "", "", "", dir, "1", dir))
        Assert.Equal(-1, InitFVRecorder("test", "5", "300", "-1", "", "", "", "", dir, "1", dir))
    End Sub

    <Fact>
    Public Sub StartRecordsTheWholeScreenWithTheChosenSettings()
        Configure()
        Assert.Equal(0, FVRecStart("meet1"))
        FVRecStop()

        Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
        Dim size As String = XDisplayWidth(display, 0) & "x" & XDisplayHeight(display, 0)
        XCloseDisplay(display)
        Dim recording As String = ReadRecording("meet1.wmv")
        ' The bitrate setting 300 appears as 300000, so it is multiplied by 1000. The region
        ' starts at 0,0, and both the region and the output size equal the whole screen.
        For Each setting As String In {"Region: 0,0 " & size, "Output size: " & size, "Frame rate: 5", "Video codec: Windows Media Video V7", "Video bitrate: 300000",
                                       "Audio codec: Windows Media Audio Voice 9", "Audio format: 16 kbps, 16 kHz, mono", "Audio device: virtual-audio-capturer"}
            Assert.Contains(setting, recording)
        Next
        Assert.Contains("録画アイコンの開始に成功しました", ReadLog())
    End Sub

    <Fact>
    Public Sub StopEndsTheIndicatorAndCompletesTheFile()
        Configure()
        FVRecStart("meet1")
        Assert.Equal(0, FVRecStop())
        ' The stub writes the Recorded seconds line only in Stop, so its presence shows the
        ' capturer was stopped and the file closed.
        Assert.Contains("Recorded seconds: ", ReadRecording("meet1.wmv"))
        Assert.Contains("FVRecStop 録画の停止に成功しました :0", ReadLog())
        ' StopFVRecorder2 also returns 0 when called after the recording has already stopped.
        Assert.Equal(0, StopFVRecorder2())
    End Sub

    <Fact>
    Public Sub CompressZeroRecordsALosslessAvi()
        Configure(compress:="0")
        Assert.Equal(0, FVRecStart("meet1"))
        FVRecStop()
        ' With compress 0, only an .avi is written and it uses the lossless codec.
        Assert.False(File.Exists(Path.Combine(dir, "rec", "meet1.wmv")))
        Assert.Contains("Video codec: Bytescout Lossless", ReadRecording("meet1.avi"))
    End Sub

    <Fact>
    Public Sub ASecondStartIsRefusedWhileOneIsHeld()
        Configure()
        FVRecStart("meet1")
        ' The refused start creates no meet2.wmv, and once the first recording stops a new start
        ' succeeds.
        Assert.Equal(-1, FVRecStart("meet2"))
        Assert.False(File.Exists(Path.Combine(dir, "rec", "meet2.wmv")))
        FVRecStop()
        Assert.Equal(0, FVRecStart("meet3"))
    End Sub

    <Fact>
    Public Sub AnAudioDeviceWithoutLinesFallsBackToTheFirstWithLines()
        ' The stub maps an unknown name to device -1 with no lines. Its first device, Stereo Mix,
        ' has 0 lines and virtual-audio-capturer has 2, so the expected fallback skips the first.
        Configure(audioDevice:="no-such-device")
        Assert.Equal(0, FVRecStart("meet1"))
        FVRecStop()
        Assert.Contains("Audio device: virtual-audio-capturer", ReadRecording("meet1.wmv"))
    End Sub

    <Fact>
    Public Sub AnUnknownAudioCodecOrFormatFailsTheStart()
        ' The stub accepts any codec name but then offers no formats, so the start must fail and
        ' the log names the rejected codec.
        Configure(audioCodec:="No Such Codec")
        Assert.Equal(-1, FVRecStart("meet1"))
        Assert.Contains("オーディオコーデック指定できませんでした No Such Codec", ReadLog())
        ' After the failed start StopFVRecorder returns -1, and FVRecStop is called before
        ' reconfiguring.
        Assert.Equal(-1, StopFVRecorder())
        FVRecStop()

        ' Configure sets every value again, so the codec is back to the default and only the
        ' format is unknown.
        Configure(audioFormat:="99 kbps, 16 kHz, mono")
        Assert.Equal(-1, FVRecStart("meet1"))
        Assert.Contains("オーディオコーデックフォーマットを指定できませんでした 99 kbps", ReadLog())
    End Sub

    <Fact>
    Public Sub WithoutADisplayTheStartFails()
        Dim display As String = Environment.GetEnvironmentVariable("DISPLAY")
        Configure()
        ' Configure runs before DISPLAY is removed, and the variable is restored in Finally so
        ' later tests can still reach the screen.
        Environment.SetEnvironmentVariable("DISPLAY", Nothing)
        Try
            Assert.Equal(-1, FVRecStart("meet1"))
        Finally
            Environment.SetEnvironmentVariable("DISPLAY", display)
        End Try
        ' The failure is logged under StartFVRecorder2, naming GetDC.
        Assert.Contains("StartFVRecorder2: GetDC() エラー発生", ReadLog())
    End Sub

End Class
