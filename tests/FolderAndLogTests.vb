' Tests where the module puts its folders and its log. WithDataHomes points the XDG data homes
' into the test folder, so the roaming and local application folders are created there. The log
' tests configure the module and then read the log file back in code page 932. Each test changes
' process-wide state, such as environment variables or the module's log folder.
Imports System.IO
Imports System.Text
Imports Xunit

Public Class FolderAndLogTests
    Inherits TestFolder

    ''' <summary>
    ''' Saves both variables, points them under dir for the call, and restores them in Finally even
    ''' when an assertion throws. Restoring Nothing removes a variable that was unset before.
    ''' Environment variables are process-wide, so a test running at the same time would see the
    ''' redirected values.
    ''' </summary>
    Private Sub WithDataHomes(ByVal test As Action)
        Dim config As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Dim data As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(dir, "roaming"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(dir, "local"))
        Try
            test()
        Finally
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", config)
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", data)
        End Try
    End Sub

    <Fact>
    Public Sub TheApplicationFoldersAreCreatedUnderTheUsersFolders()
        WithDataHomes(
            Sub()
                Dim roaming As String = ""
                Dim local As String = ""
                Dim logDir As String = ""
                ' Each getter fills its argument with the folder path, creates the folder and
                ' returns the path's length.
                Assert.Equal(Path.Combine(dir, "roaming", "TALBEREL", "FreshVoice").Length, GetAppDataDir(roaming))
                Assert.Equal(Path.Combine(dir, "roaming", "TALBEREL", "FreshVoice"), roaming)
                Assert.True(Directory.Exists(roaming))
                Assert.Equal(Path.Combine(dir, "local", "TALBEREL", "FreshVoice").Length, GetLocalAppDataDir(local))
                Assert.Equal(Path.Combine(dir, "local", "TALBEREL", "FreshVoice"), local)
                Assert.True(Directory.Exists(local))
                ' The log folder is local plus a separator, "log" and a closing separator, so it
                ' is 1 + 3 + 1 = 5 characters longer.
                Assert.Equal(local.Length + 5, GetFVLogDir(logDir))
                Assert.Equal(Path.Combine(local, "log") & Path.DirectorySeparatorChar, logDir)
            End Sub)
    End Sub

    <Fact>
    Public Sub TheRecorderDataFolderIsTheOneTheNativeRecorderReports()
        WithDataHomes(Sub() Assert.Equal(Path.Combine(dir, "local", "TALBEREL", "FreshVoice"), GetFVRecorderDataDir()))
    End Sub

    <Fact>
    Public Sub TheLogGetsTimestampedLinesInCodePage932()
        Configure()
        ' The trailing separator is needed because the log file name is joined to this folder by
        ' plain concatenation below.
        Dim other As String = Directory.CreateDirectory(Path.Combine(dir, "other")).FullName & Path.DirectorySeparatorChar
        ' A folder that does not exist is refused with False.
        Assert.False(SetLogDir(Path.Combine(dir, "missing") & Path.DirectorySeparatorChar))
        Assert.True(SetLogDir(other))
        DebugPrint("録音録画")
        Dim lines() As String = File.ReadAllLines(other & "fvreclog.txt", Encoding.GetEncoding(932))
        ' Each line starts with the date and a time to milliseconds, then " # " and the text.
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3} # 録音録画$", lines(lines.Length - 1))
    End Sub

    <Fact>
    Public Sub WithDebuggingOffOnlyForcedLinesAreWritten()
        ' With debug "0", DebugPrint lines are dropped while ErrorPrint lines are still written.
        Configure(debugFlag:="0")
        DebugPrint("plain line")
        ErrorPrint("forced line")
        Assert.DoesNotContain("plain line", ReadLog())
        Assert.Contains("forced line", ReadLog())
    End Sub

    <Fact>
    Public Sub TheLogIsRenamedOncePastItsSizeLimit()
        Configure()
        Dim logFile As String = Path.Combine(dir, "log", "fvreclog.txt")
        ' New Byte(5000000) has 5000001 elements, because a VB array bound is the highest index,
        ' not the count.
        File.WriteAllBytes(logFile, New Byte(5000000) {})
        DebugPrint("after rotation")
        Dim old() As String = Directory.GetFiles(Path.Combine(dir, "log"), "fvreclog.old.*.txt")
        Assert.Single(old)
        Assert.Matches("fvreclog\.old\.\d{12}\.txt$", old(0))
        ' The old file keeps its full 5000001 bytes, so it was renamed unchanged. The new log
        ' holds only the one line, ending in CRLF.
        Assert.Equal(5000001, New FileInfo(old(0)).Length)
        Assert.Matches("^\d{4}-[^\n]* # after rotation\r\n$", ReadLog())
    End Sub

End Class
