Imports System.Runtime.InteropServices
Imports System.IO
Imports BytescoutScreenCapturingLib

''' <summary>
''' Holds one desktop-and-audio recording session as module-level state. InitFVRecorder turns string
''' settings into the FVREC fields. FVRecStart builds the output path and starts the native
''' indicator from FVRecorder.dll and then the Bytescout capturer, and FVRecStop stops both in the
''' same order. InitFVRecorder must run first, because FVRecStart reads FVRECDir and the codec
''' fields it fills. Only one capturer is held at a time: StartFVRecorder2 refuses to start while
''' one exists, and StopFVRecorder2 releases it. Every method reports through DebugPrint, which
''' appends timestamped lines to one log file under a lock; the remaining functions are path,
''' byte-string and settings-file helpers.
''' </summary>
Public Module crtlRecorder

    '録音録画を行います。
    Private FVAppName As String = ""
    ''' <summary>
    ''' Holds the bare name given to FVRecStart, which then replaces it with the full path and
    ''' extension; FVRecStop only logs it.
    ''' </summary>
    Private FVRecFileName As String = ""
    ''' <summary>
    ''' Frames per second passed to capturer.FPS. InitFVRecorder accepts zero, because it rejects
    ''' only negative values.
    ''' </summary>
    Private FVRECFramerate As Integer = 1
    ''' <summary>
    ''' Kilobits per second. StartFVRecorder2 multiplies this by 1000 for WMVVideoBitrate, so 256
    ''' becomes 256000; AVI output ignores it.
    ''' </summary>
    Private FVRECBitrate As Integer = 256
    ''' <summary>
    ''' Must match a WMV video codec name that the capturer knows. It is used only when
    ''' FVRECCompress is non-zero.
    ''' </summary>
    Private FVRECVideoCodec As String = "Windows Media Video V7"
    ''' <summary>
    ''' Used only for WMV output, and set by name before a format is chosen.
    ''' </summary>
    Private FVRECAudioCodec As String = "Windows Media Audio Voice 9"
    ''' <summary>
    ''' Compared for exact equality with GetWMVAudioFormatDescription, so its wording and spacing
    ''' must match the capturer's text.
    ''' </summary>
    Private FVRECAudioCodecFormat As String = "16 kbps, 16 kHz, mono"
    ''' <summary>
    ''' Tried first by name. If it has no lines, StartFVRecorder2 falls back to the first device
    ''' that has some.
    ''' </summary>
    Private FVRECAudioDevice As String = "virtual-audio-capturer"
    ''' <summary>
    ''' Any non-zero value selects WMV output and WMV codecs; only 0 selects AVI. InitFVRecorder
    ''' accepts any value from 0 upward.
    ''' </summary>
    Private FVRECCompress As Integer = 1 '1=wmv 0=avi
    ''' <summary>
    ''' Ends with a directory separator once InitFVRecorder succeeds, so FVRecStart can join file
    ''' names to it directly.
    ''' </summary>
    Private FVRECDir As String = ""

    'オプション項目
    Private FVRECLog As Integer = 10

    'デバッグ用フラグ
    Private DebugFlag As Boolean = False
    ''' <summary>
    ''' DebugPrint joins this directly to the file name, so it must be empty or end with a
    ''' separator. While it is empty, the log is written relative to the current working directory.
    ''' </summary>
    Private LogDir As String = "" 'ログディレクトリ

    ''' <summary>
    ''' Set from the start of StartFVRecorder2 until StopFVRecorder2 clears it. StartFVRecorder2
    ''' uses it as its single-session guard.
    ''' </summary>
    Private capturer As BytescoutScreenCapturingLib.CapturerClass = Nothing
    'ログファイルの最大サイズ
    Private LogMaxSize As Integer = 5000000
    '排他用
    Private logLock As New Object

    ''' <summary>
    ''' GetDeviceCaps index for the physical desktop height in pixels.
    ''' </summary>
    Private Const DESKTOPVERTRES = 117
    ''' <summary>
    ''' GetDeviceCaps index for the physical desktop width in pixels.
    ''' </summary>
    Private Const DESKTOPHORZRES = 118

    ''' <summary>
    ''' Ansi marshalling passes the file name as a narrow string. Callers treat a return of 0 as
    ''' success.
    ''' </summary>
    Public Declare Ansi Function StartFVRecorder Lib "FVRecorder.dll" (ByVal iLogLevel As Integer, ByVal pFileName As String) As Integer
    ''' <summary>
    ''' FVRecStop calls this before releasing the capturer, and a non-zero result is only logged.
    ''' </summary>
    Public Declare Auto Function StopFVRecorder Lib "FVRecorder.dll" () As Integer
    ''' <summary>
    ''' Writes a null-terminated narrow path into the caller's buffer, which GetFVRecorderDataDir
    ''' decodes with ByteToString.
    ''' </summary>
    Public Declare Auto Function FV_GetLocalAppDataDir Lib "FVRecorder.dll" (ByVal path() As Byte, ByVal pathLen As Integer) As Integer

    ''' <summary>
    ''' GetDC(0) returns the device context of the whole screen. Each successful call must be paired
    ''' with ReleaseDC.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetDC")>
    Private Function GetDC(ByVal hwnd As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Releases the screen device context obtained by GetDC(0), as StartFVRecorder2 does once it
    ''' has read the resolution.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="ReleaseDC")>
    Private Function ReleaseDC(ByVal hwnd As IntPtr, ByVal hdc As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Reads one capability value selected by nIndex from a device context.
    ''' </summary>
    <DllImport("gdi32.dll", EntryPoint:="GetDeviceCaps")>
    Private Function GetDeviceCaps(ByVal hdc As IntPtr, ByVal nIndex As Integer) As Integer
    End Function

    ''' <summary>
    ''' Returns 0 when every setting is accepted, and -1 on the first rejected setting or on any
    ''' exception. Settings accepted before a failure stay applied to the module fields.
    ''' </summary>
    Public Function InitFVRecorder( _
                                    ByVal strAppName As String _
                                    , ByVal strFramerate As String _
                                    , ByVal strBitrate As String _
                                    , ByVal strCompress As String _
                                    , ByVal strVideoCodec As String _
                                    , ByVal strAudioCodec As String _
                                    , ByVal strAudioCodecFormat As String _
                                    , ByVal strAudioDevice As String _
                                    , ByVal strRecDir As String _
                                    , ByVal strDebugFlag As String _
                                    , ByVal strDebugPrintPath As String _
                                    ) As Integer

        InitFVRecorder = -1

        Try

            ' fvInt turns empty or non-numeric text into 0, so debug logging is enabled only by a
            ' number of 1 or more.
            If (fvInt(strDebugFlag) >= 1) Then
                DebugFlag = True
            Else
                DebugFlag = False
            End If

            ' The log directory is set before the other checks so their messages go there. An
            ' empty path leaves LogDir unchanged.
            If (strDebugPrintPath.Length > 0) Then
                If (My.Computer.FileSystem.DirectoryExists(strDebugPrintPath) = False) Then
                    System.IO.Directory.CreateDirectory(strDebugPrintPath)
                End If
                ' Adds a trailing separator when it is missing, so "C:\logs" becomes "C:\logs\".
                ' This keeps the DebugPrint concatenation valid.
                If (strDebugPrintPath.LastIndexOf(System.IO.Path.DirectorySeparatorChar.ToString()) <> strDebugPrintPath.Length - 1) Then
                    strDebugPrintPath = strDebugPrintPath + System.IO.Path.DirectorySeparatorChar
                End If
                SetLogDir(strDebugPrintPath)

            Else
                DebugPrint("InitFVRecorder DebugPrintPathが異常です。標準のログディレクトリを使用します。 LogDir=" + LogDir)
            End If

            ' FVRECLog is the log level passed to the native indicator: 10 with debugging on, 0
            ' with it off.
            If DebugFlag = True Then
                FVRECLog = 10
            Else
                FVRECLog = 0
            End If

            If (strAppName.Length >= 0) Then
                FVAppName = strAppName
            Else
                DebugPrint("InitFVRecorder AppNameが異常です。strAppName=" + strAppName)
                Exit Function
            End If

            ' Empty or non-numeric text parses to 0 and is accepted as the frame rate.
            If (fvInt(strFramerate) >= 0) Then
                FVRECFramerate = fvInt(strFramerate)
            Else
                DebugPrint("InitFVRecorder Framerateが異常です。strFramerate＝" + strFramerate)
                Exit Function
            End If
            ' A zero or negative bitrate leaves the earlier value, which starts at 256.
            If (fvInt(strBitrate) > 0) Then
                FVRECBitrate = fvInt(strBitrate)
            End If

            ' Empty strings keep the defaults, or the values from an earlier call.
            If strVideoCodec <> "" Then
                FVRECVideoCodec = strVideoCodec
            End If
            If strAudioCodec <> "" Then
                FVRECAudioCodec = strAudioCodec
            End If
            If strAudioCodecFormat <> "" Then
                FVRECAudioCodecFormat = strAudioCodecFormat
            End If
            If strAudioDevice <> "" Then
                FVRECAudioDevice = strAudioDevice
            End If
            ' "0" selects AVI. Non-numeric text also parses to 0 and so selects AVI as well.
            If (fvInt(strCompress) > -1) Then
                FVRECCompress = fvInt(strCompress)
            Else
                DebugPrint("InitFVRecorder compressが異常です。strCompress=" + strCompress)
                Exit Function
            End If

            ' CreateDirectory also creates missing parent folders. If it fails it throws into the
            ' outer handler, which makes the function return -1.
            If (My.Computer.FileSystem.DirectoryExists(strRecDir) = False) Then
                DebugPrint("InitFVRecorder 指定されたディレクトリが存在しません。新規作成を行います。 strRecDir=" + strRecDir)
                System.IO.Directory.CreateDirectory(strRecDir)
            End If
            If (My.Computer.FileSystem.DirectoryExists(strRecDir) = False) Then
                DebugPrint("InitFVRecorder 指定されたディレクトリが異常です。 strRecDir=" + strRecDir)
                Exit Function
            Else
                ' Adds a trailing separator, for example "D:\rec" becomes "D:\rec\", because
                ' FVRecStart joins file names to FVRECDir directly.
                If (strRecDir.LastIndexOf(System.IO.Path.DirectorySeparatorChar.ToString()) <> strRecDir.Length - 1) Then
                    strRecDir = strRecDir + System.IO.Path.DirectorySeparatorChar
                End If
                FVRECDir = strRecDir
                DebugPrint("InitFVRecorder 初期化に成功しました。出力先=" + FVRECDir)
            End If

            InitFVRecorder = 0

        Catch ex As System.Exception
            ErrorPrint("InitFVRecorder 例外発生", ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the capturer's result from StartFVRecorder2, so a failure of the native indicator
    ''' alone is logged but does not make the function fail. When the capturer fails to start, the
    ''' indicator is stopped again. Returns -1 when the directory checks fail or an exception occurs.
    ''' </summary>
    Public Function FVRecStart(ByVal fileName As String) As Integer

        FVRecStart = -1

        DebugPrint("FVRecStart START")
        Try

            FVRecFileName = fileName

            Dim di As System.IO.DirectoryInfo = Nothing
            Try
                di = My.Computer.FileSystem.GetDirectoryInfo(FVRECDir)
            Catch

                DebugPrint("FVRecStart 指定されたパスは無効です。 FVRECDir=" + FVRECDir)
                Exit Function
            End Try

            Dim attributes As System.IO.FileAttributes = di.Attributes
            ' The output path must be a directory and must not have the read-only attribute set.
            If (attributes And System.IO.FileAttributes.Directory) <> System.IO.FileAttributes.Directory Then
                DebugPrint("FVRecStart 指定されたパスはディレクトリではありません。")
                Exit Function
            End If

            If (attributes And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly Then
                DebugPrint("FVRecStart 指定されたパスは書込み禁止です。")
                Exit Function
            End If

            ' With FVRECDir "C:\rec\" and fileName "meet1", the result is "C:\rec\meet1.wmv" when
            ' FVRECCompress is 1 and "C:\rec\meet1.avi" when it is 0.
            If FVRECCompress <> 0 Then
                FVRecFileName = FVRECDir + FVRecFileName + ".wmv"
            Else
                FVRecFileName = FVRECDir + FVRecFileName + ".avi"
            End If
            DebugPrint("FVRecStart 録画ファイルの作成を開始します。ファイル名: " + FVRecFileName + "  フレームレート: " + FVRECFramerate.ToString + " Frame/秒  ビットレート: " + FVRECBitrate.ToString + " Kbps")

            Try
                My.Computer.FileSystem.GetFileInfo(FVRecFileName)
            Catch
                DebugPrint("FVRecStart 指定されたファイル名は既に存在します。上書きします。")
            End Try

            Dim ret As Integer = 0
            ' The native indicator starts first. Its result is only logged before capture starts.
            ret = StartFVRecorder(FVRECLog, FVRecFileName)
            If (ret <> 0) Then
                DebugPrint("FVRecStart 録画アイコンの開始に失敗しました エラー:" & ret)
            Else
                DebugPrint("FVRecStart 録画アイコンの開始に成功しました  :" & ret)
            End If


            ' Overwrites ret, so the return value reflects only the capture start.
            ret = StartFVRecorder2(FVRECLog, FVRecFileName, FVRECFramerate, FVRECBitrate, FVRECCompress, FVRECVideoCodec, FVRECAudioCodec, FVRECAudioCodecFormat, FVRECAudioDevice)
            If (ret <> 0) Then
                DebugPrint("FVRecStart 録画の開始に失敗しました2 エラー:" & ret)
                StopFVRecorder()
            Else
                DebugPrint("FVRecStart 録画の開始に成功しました2  :" & ret)
            End If

            FVRecStart = ret

        Catch ex As System.Exception
            ErrorPrint("FVRecStart 例外発生", ex)
        End Try

        DebugPrint("FVRecStart END")

    End Function

    ''' <summary>
    ''' Stops the indicator first and then the capturer. StopFVRecorder2 returns 0, so this function
    ''' returns 0 unless an exception occurs, in which case it returns -1. An indicator failure is
    ''' only logged.
    ''' </summary>
    Public Function FVRecStop() As Integer

        FVRecStop = -1

        DebugPrint("FVRecStop START")
        Try

            ' Holds the native stop result only for logging; the capturer's result then replaces
            ' it.
            Dim ret As Integer
            ret = StopFVRecorder()
            If (ret <> 0) Then
                DebugPrint("FVRecStop 録画の停止に失敗しました エラー:" & ret)
            Else
                DebugPrint("FVRecStop 録画の停止に成功しました :" & ret & " ファイル名:" & FVRecFileName)
            End If

            ret = StopFVRecorder2()
            If (ret <> 0) Then
                DebugPrint("FVRecStop 録画の停止に失敗しました2 エラー:" & ret)
            Else
                DebugPrint("FVRecStop 録画の停止に成功しました2 :" & ret & " ファイル名:" & FVRecFileName)
            End If


            FVRecStop = ret

        Catch ex As System.Exception
            ErrorPrint("FVRecStop 例外発生", ex)
        End Try
        DebugPrint("FVRecStop END")

    End Function

    ''' <summary>
    ''' The parameters share the names of the module fields and hide them, so only the passed values
    ''' are used. Each setting has its own Try, and the first failure returns -1. The capturer stays
    ''' assigned after a failure, so later calls stop at the guard until StopFVRecorder2 clears it.
    ''' </summary>
    Public Function StartFVRecorder2(ByVal FVRECLog As Integer, ByVal FVRecFileName As String, ByVal FVRECFramerate As Integer, ByVal FVRECBitrate As Integer, FVRECCompress As Integer, FVRecVideoCodec As String, FVRecAudioCodec As String, FVRecAudioCodecFormat As String, FVRecAudioDevice As String) As Integer

        StartFVRecorder2 = -1

        ' While a capturer is held, a second start returns -1 and leaves the current session
        ' unchanged.
        If (capturer Is Nothing = False) Then
            Exit Function
        End If

        Try

            capturer = New BytescoutScreenCapturingLib.CapturerClass

        Catch ex As System.Exception
            ErrorPrint("StartFVRecorder2: スクリーンキャプチャクラス生成 例外発生", ex)
            Exit Function
        End Try

        Try
            capturer.RegistrationName = "recorder@company.example"
            capturer.RegistrationKey = "YOUR-REGISTRATION-KEY"

        Catch ex As System.Exception
            ErrorPrint("StartFVRecorder2: スクリーンキャプチャクラスライセンス指定 例外発生", ex)
            Exit Function

        End Try

        Try
            ' A region capture with the rectangle set below covers the desktop from 0,0 at the
            ' reported physical resolution.
            capturer.CapturingType = BytescoutScreenCapturingLib.CaptureAreaType.catRegion

        Catch ex As System.Exception
            ErrorPrint("StartFVRecorder2: キャプチャタイプ指定 例外発生", ex)
            Exit Function

        End Try


        Try
            ' Output size equals capture size, so frames are recorded at the desktop's physical
            ' pixel size.
            Dim myDesktop As IntPtr = GetDC(0)
            If myDesktop = 0 Then
                ErrorPrint("StartFVRecorder2: GetDC() エラー発生")
                Exit Function
            End If
            Dim Width As Integer = GetDeviceCaps(myDesktop, DESKTOPHORZRES)
            Dim Height As Integer = GetDeviceCaps(myDesktop, DESKTOPVERTRES)
            DebugPrint("StartFVRecorder2: 取得した実解像度 Width: " & Width & ", Height: " & Height)

            ' The device context is released as soon as the two values have been read.
            ReleaseDC(0, myDesktop)

            capturer.CaptureRectLeft = 0
            capturer.CaptureRectTop = 0
            capturer.CaptureRectWidth = Width
            capturer.CaptureRectHeight = Height

            capturer.OutputWidth = Width
            capturer.OutputHeight = Height

        Catch ex As System.Exception
            ErrorPrint("StartFVRecorder2: キャプチャサイズ指定 例外発生", ex)
            Exit Function

        End Try

        Try
            'デバイス名でデバイスの選定を試行し、ラインが無い場合は他のデバイスを順に試す
            DebugPrint("FVRecAudioDevice = " + FVRecAudioDevice)
            capturer.CurrentAudioDeviceName = FVRecAudioDevice

            ' Example: the named device has 0 lines and devices 0 and 1 have 0 and 2 lines; the
            ' loop stops at device 1. If no device has lines, the last device tried stays selected
            ' and the check below fails.
            If (capturer.CurrentAudioDeviceLineCount = 0) Then
                'デバイスの順にラインカウントを取り、0以上のものがあればそれを採用する
                For i As Integer = 0 To capturer.AudioDeviceCount - 1
                    capturer.CurrentAudioDevice = i

                    If (capturer.CurrentAudioDeviceLineCount > 0) Then
                        Exit For
                    End If
                Next
            End If

            If (capturer.CurrentAudioDeviceLineCount = 0) Then
                ErrorPrint("StartFVRecorder2: 有効な音声デバイスを選択できませんでした")
                Exit Function
            End If

        Catch ex As System.Exception
            ErrorPrint("StartFVRecorder2: オーディオデバイス指定 例外発生", ex)
            Exit Function

        End Try

        'ビデオコーデックを情報取得のためにリストアップ
        For i As Integer = 0 To capturer.WMVVideoCodecsCount - 1
            ' Uses ErrorPrint so the available codec names are logged even when DebugFlag is off.
            ErrorPrint("GetWMVVideoCodecName = " + capturer.GetWMVVideoCodecName(i))
        Next

        Try
            'ビデオコーデックを選定
            If FVRECCompress <> 0 Then
                capturer.CurrentWMVVideoCodecName = FVRecVideoCodec
            Else
                ' AVI output ignores FVRecVideoCodec and always uses this codec name.
                capturer.CurrentVideoCodecName = "Bytescout Lossless"
            End If

        Catch ex As System.Exception
            ErrorPrint("StartFVRecorder2: ビデオコーデック指定 例外発生", ex)
            Exit Function

        End Try


        Try
            'ビデオフレームレートを指定
            capturer.FPS = FVRECFramerate

        Catch ex As System.Exception
            ErrorPrint("StartFVRecorder2: ビデオフレームレート指定 例外発生", ex)
            Exit Function

        End Try


        Try
            'ビデオビットレートを指定
            If FVRECCompress <> 0 Then
                ' For example, 256 becomes 256000. The bitrate is set only for WMV output.
                capturer.WMVVideoBitrate = FVRECBitrate * 1000
            End If

        Catch ex As System.Exception
            ErrorPrint("StartFVRecorder2: ビデオビットレート指定 例外発生", ex)
            Exit Function

        End Try

        'オーディオコーデックを情報取得のためにリストアップ
        For i As Integer = 0 To capturer.WMVAudioCodecsCount - 1
            ' Lists the WMV audio codec names through forced log output, as is done for the video
            ' codecs.
            ErrorPrint("GetWMVAudioCodecName = " + capturer.GetWMVAudioCodecName(i))
        Next

        Try
            'オーディオコーデックを選定
            'オーディオコーデックのフォーマットを選定
            If FVRECCompress <> 0 Then
                capturer.CurrentWMVAudioCodecName = FVRecAudioCodec

                ' No formats after the codec name is set is treated as the codec not being
                ' accepted.
                If (capturer.WMVAudioFormatCount <= 0) Then
                    ErrorPrint("StartFVRecorder2: オーディオコーデック指定できませんでした " + FVRecAudioCodec)
                    Exit Function
                End If

                ' Picks the first format whose description exactly matches the requested text.
                For i As Integer = 0 To capturer.WMVAudioFormatCount - 1
                    If (capturer.GetWMVAudioFormatDescription(i) = FVRecAudioCodecFormat) Then
                        capturer.CurrentWMVAudioFormat = i
                        Exit For
                    End If
                Next
                ' Reads back the description of the current format. This also catches the case
                ' where the loop found no match and the earlier selection remains.
                If (capturer.GetWMVAudioFormatDescription(capturer.CurrentWMVAudioFormat) <> FVRecAudioCodecFormat) Then
                    ErrorPrint("StartFVRecorder2: オーディオコーデックフォーマットを指定できませんでした " + FVRecAudioCodecFormat)
                    Exit Function
                End If
            End If

        Catch ex As System.Exception
            ErrorPrint("StartFVRecorder2: オーディオコーデック指定 例外発生", ex)
            Exit Function

        End Try

        Try
            'ファイル名を指定
            capturer.OutputFileName = FVRecFileName

        Catch ex As System.Exception
            ErrorPrint("StartFVRecorder2: 出力ファイル名指定 例外発生", ex)
            Exit Function

        End Try

        ' Turns off the mouse button, click and hotspot overlays in the recording.
        Try
            'オプション項目を指定
            capturer.AnimateMouseButtons = False
            capturer.AnimateMouseClicks = False
            capturer.ShowMouseHotSpot = False

        Catch ex As System.Exception
            ErrorPrint("StartFVRecorder2: 録画オプション指定 例外発生", ex)
            Exit Function

        End Try

        ' Returns 0 only after Run succeeds. From then on, StopFVRecorder2 must be called to stop
        ' and release the capturer.
        Try
            'キャプチャ録画スタート
            capturer.Run()

        Catch ex As System.Exception
            ErrorPrint("StartFVRecorder2: 録音録画開始 例外発生", ex)
            Exit Function

        End Try

        StartFVRecorder2 = 0

    End Function

    ''' <summary>
    ''' Stops the capturer only if it is running, then drops the reference so the next
    ''' StartFVRecorder2 creates a new one. Called with no capturer, it does nothing and still
    ''' returns 0.
    ''' </summary>
    Public Function StopFVRecorder2() As Integer

        If (capturer Is Nothing = False) Then

            If (capturer.IsRunning) Then
                capturer.Stop()
            End If

            capturer = Nothing

        End If

        StopFVRecorder2 = 0

    End Function

    ''' <summary>
    ''' buf(128) holds 129 bytes. The native return value is not checked, and an exception gives "".
    ''' </summary>
    Public Function GetFVRecorderDataDir() As String
        Dim dirName As String = ""
        Dim buf(128) As Byte
        Try
            FV_GetLocalAppDataDir(buf, buf.Length)
            dirName = ByteToString(buf)

        Catch ex As System.Exception
            ErrorPrint("GetFVRecorderDataDir 例外発生:", ex)
        End Try

        Return dirName
    End Function

    ''' <summary>
    ''' Gets the roaming AppData folder, creating it if needed, and then appends and creates two
    ''' nested subfolders. Returns the length of the final path, or -1 if the folder lookup fails.
    ''' The 261-byte buffers hold a MAX_PATH-length path plus its terminator.
    ''' </summary>
    Public Function GetAppDataDir(ByRef dirName As String) As Integer
        Dim ret As Integer

        Dim c_dirAppData(260) As Byte
        Dim c_dirTalberel(260) As Byte
        Dim c_dirFreshVoice(260) As Byte

        Const CSIDL_APPDATA As Integer = &H1A
        Const CSIDL_FLAG_CREATE As Integer = &H8000
        Dim c_null As IntPtr

        ' c_null is never assigned, so it is IntPtr.Zero: no owner window and no access token.
        ret = WinDll.SHGetFolderPathA(c_null, CSIDL_APPDATA Or CSIDL_FLAG_CREATE, c_null, 0, c_dirAppData)
        If (ret <> 0) Then
            ErrorPrint("SHGetFolderPathA ERROR:" & ret)
            ret = -1
        Else
            ' Each step copies the previous buffer and appends in place, so each level has its own
            ' buffer. StringToByte supplies the null terminator that PathAppendA expects.
            ' CreateDirectoryA results are ignored, so a folder that already exists does not stop
            ' the function.
            c_dirAppData.CopyTo(c_dirTalberel, 0)
            WinDll.PathAppendA(c_dirTalberel, StringToByte("TALBEREL"))
            WinDll.CreateDirectoryA(c_dirTalberel, c_null)
            c_dirTalberel.CopyTo(c_dirFreshVoice, 0)
            WinDll.PathAppendA(c_dirFreshVoice, StringToByte("FreshVoice"))
            WinDll.CreateDirectoryA(c_dirFreshVoice, c_null)

            dirName = ByteToString(c_dirFreshVoice)

            ret = dirName.Length
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Works like GetAppDataDir but starts from the local, non-roaming AppData folder.
    ''' </summary>
    Public Function GetLocalAppDataDir(ByRef dirName As String) As Integer
        Dim ret As Integer = -1

        Dim c_dirAppData(260) As Byte
        Dim c_dirTalberel(260) As Byte
        Dim c_dirFreshVoice(260) As Byte

        Const CSIDL_LOCAL_APPDATA As Integer = &H1C
        Const CSIDL_FLAG_CREATE As Integer = &H8000
        Dim c_null As IntPtr

        ret = WinDll.SHGetFolderPathA(c_null, CSIDL_LOCAL_APPDATA Or CSIDL_FLAG_CREATE, c_null, 0, c_dirAppData)
        If (ret <> 0) Then
            ErrorPrint("SHGetFolderPathA ERROR:" & ret)
            ret = -1
        Else
            c_dirAppData.CopyTo(c_dirTalberel, 0)
            WinDll.PathAppendA(c_dirTalberel, StringToByte("TALBEREL"))
            WinDll.CreateDirectoryA(c_dirTalberel, c_null)
            c_dirTalberel.CopyTo(c_dirFreshVoice, 0)
            WinDll.PathAppendA(c_dirFreshVoice, StringToByte("FreshVoice"))
            WinDll.CreateDirectoryA(c_dirFreshVoice, c_null)

            dirName = ByteToString(c_dirFreshVoice)

            ret = dirName.Length
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Adds "log" plus a separator without creating the folder. The lookup's return value is
    ''' overwritten. If the lookup fails, dirName stays empty and AppendPath gives "\log\".
    ''' </summary>
    Public Function GetFVLogDir(ByRef strDir As String) As Integer
        Dim ret As Integer = -1

        Dim dirName As String = ""

        ret = GetLocalAppDataDir(dirName)

        strDir = AppendPath(dirName, "log")
        ret = strDir.Length

        Return ret
    End Function

    ''' <summary>
    ''' Accepts only an existing directory and returns False otherwise. A rejection is logged only
    ''' when the current LogDir exists. The caller must supply the trailing separator.
    ''' </summary>
    Public Function SetLogDir(ByVal strDir As String) As Boolean

        Dim result As Boolean = False

        Try

            If (strDir.Length <= 0) Or (Directory.Exists(strDir) = False) Then
                If (Directory.Exists(LogDir)) Then
                    DebugPrint("SetLogDir 指定されたディレクトリは無効です:" + strDir)
                End If
                Exit Try
            End If
            LogDir = strDir
            DebugPrint("SetLogDir ログディレクトリを設定しました:" + strDir)
            result = True
        Catch ex As System.Exception
            ErrorPrint("SetLogDir 例外発生:" + ex.ToString)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' ErrorPrint always forces output, so errors are logged even when DebugFlag is off.
    ''' </summary>
    Public Sub ErrorPrint(ByVal message As String, ByVal ex As System.Exception)
        DebugPrint(message + ex.ToString, True)
    End Sub

    Public Sub ErrorPrint(ByVal message As String)
        DebugPrint(message, True)
    End Sub

    ''' <summary>
    ''' Appends the exception text to the message and honours forceOut, unlike ErrorPrint.
    ''' </summary>
    Public Sub DebugPrint(ByVal message As String, ByVal ex As System.Exception, Optional ByVal forceOut As Boolean = False)
        DebugPrint(message + ex.ToString, forceOut)
    End Sub

    ''' <summary>
    ''' Returns at once unless debugging is on or output is forced. Otherwise it rotates and appends
    ''' under logLock, so concurrent callers never interleave a write and a rename.
    ''' </summary>
    Public Sub DebugPrint(ByVal message As String, Optional ByVal forceOut As Boolean = False)

        'DebugFlagがfalseなら何もしない
        If (DebugFlag = False) And (forceOut = False) Then
            Exit Sub
        End If

        '排他ロック
        SyncLock logLock

            Dim fName As String = "fvreclog"
            Dim lFile As String = LogDir + fName + ".txt"
            Dim lInfo As New FileInfo(lFile)

            Dim lTime As String = Format(Now, "yyyy-MM-dd HH:mm:ss.fff")
            Dim enc As System.Text.Encoding
            Dim logLine As String

            'ログファイルサイズオーバーチェック
            Try
                ' Above LogMaxSize bytes, the file is renamed to a pattern like
                ' fvreclog.old.yyyyMMddHHmm.txt. A second rotation in the same minute makes
                ' File.Move fail; the error is swallowed and writing continues in the current
                ' file.
                If lInfo.Exists Then
                    If lInfo.Length > LogMaxSize Then
                        '現在の日時を付けたファイル名に変更
                        File.Move(lFile, LogDir + fName + ".old." + Now.ToString("yyyyMMddHHmm") + ".txt")
                    End If
                End If
            Catch ex As System.Exception
                'ログ書き込みエラー
            End Try

            ' Code page 932 matches the encoding FVReadFileAsString uses when reading.
            enc = System.Text.Encoding.GetEncoding(932)

            logLine = lTime + " # " + message + vbCrLf

            ' Write failures are swallowed, so logging never throws to its callers.
            Try
                IO.File.AppendAllText(lFile, logLine, enc)
            Catch ex As System.Exception
                'ログ書き込みエラー
            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' Decodes bytes up to the first zero byte with the system ANSI code page. Bytes 41 42 00 43
    ''' give "AB". With no zero byte, the whole array is decoded.
    ''' </summary>
    Public Function ByteToString(ByRef data As Byte()) As String

        Dim i As Integer

        Try
            For i = 0 To data.Length - 1
                If data(i) = 0 Then
                    Exit For
                End If
            Next
            ByteToString = System.Text.Encoding.Default.GetString(data, 0, i)
        Catch ex As System.Exception
            ErrorPrint("ByteToString 例外発生:", ex)
            ByteToString = ""
        End Try

    End Function

    ''' <summary>
    ''' Returns the ANSI bytes followed by a zero byte, so "log" gives 4 bytes. If an exception
    ''' occurs, it returns the empty array set above.
    ''' </summary>
    Public Function StringToByte(ByRef sData As String) As Byte()
        Dim lenTerm As Integer
        Dim data() As Byte
        Dim ret() As Byte

        ret = System.Text.Encoding.Default.GetBytes("")

        Try
            data = System.Text.Encoding.Default.GetBytes(sData)
            lenTerm = data.Length

            ReDim Preserve data(lenTerm)
            data(lenTerm) = 0
            ret = data

        Catch ex As System.Exception
            ErrorPrint("StringToByte 例外発生:", ex)
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Reads the whole file as code page 932. Returns "" for a missing file or any read error.
    ''' </summary>
    Public Function FVReadFileAsString(ByVal fName As String) As String
        Dim enc As System.Text.Encoding = Nothing

        Dim ret As String = ""

        Dim sr As System.IO.StreamReader = Nothing

        Try
            If (System.IO.File.Exists(fName) = True) Then
                enc = System.Text.Encoding.GetEncoding(932)

                sr = New System.IO.StreamReader(fName, enc)

                ret = sr.ReadToEnd()

                sr.Close()
            End If

        Catch ex As System.Exception
            ErrorPrint("FVReadFileAsString 例外発生:", ex)

            ret = ""
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Removes CRs, splits on LF and trims each line. Each line is split at the first delimiter
    ''' only, so "a=b=c" gives key "a" with value "b=c". A line without a delimiter becomes a key
    ''' with "", blank lines are skipped, and a repeated key replaces the earlier value. Spaces
    ''' around the delimiter stay: "a = b" gives key "a " and value " b".
    ''' </summary>
    Public Function FVReadFileAsNameValueCollection(ByVal fileName As String, Optional ByVal delim As String = "=") As System.Collections.Specialized.NameValueCollection

        Dim buf As String
        Dim lines() As String
        Dim i As Integer

        Dim result As New System.Collections.Specialized.NameValueCollection()

        buf = FVReadFileAsString(fileName)

        buf = Replace(buf, Chr(13), "")
        lines = Split(buf, Chr(10))

        Dim keyValue() As String
        For i = 0 To lines.Length - 1
            lines(i) = Trim(lines(i))

            keyValue = Split(lines(i), delim, 2)
            If (keyValue.Length > 1) Then
                result.Item(keyValue(0)) = keyValue(1)
            Else
                If (keyValue(0) <> "") Then
                    result.Item(keyValue(0)) = ""
                End If
            End If

        Next

        Return result

    End Function

    'StringをIntegerに変換 エラーの場合0を返す
    Public Function fvInt(ByVal a As String) As Integer
        ' Val reads the leading number, so "12abc" gives 12 and "abc" gives 0. CInt then rounds,
        ' so "2.6" gives 3. A value outside the Integer range throws and returns 0.
        Dim ret As Integer

        Try
            If (a Is Nothing) = False Then
                If (a.Length > 0) Then
                    ret = CInt(Val(a))
                    Exit Try
                End If
            End If

            ret = 0
        Catch ex As System.Exception
            ErrorPrint("fvInt 例外発生:", ex)
            ret = 0
        End Try
        Return ret
    End Function

    '指定パスにディレクトリ名を連結し、末尾に区切り文字を付けたパスを返します。
    Public Function AppendPath(ByVal path As String, ByVal dirName As String) As String
        ' AppendPath("C:\a", "log") gives "C:\a\log\". No separator is added between the parts
        ' when path ends with one or dirName starts with one. path is trimmed only when a
        ' separator is added.
        Dim newPath As String

        If ((Right(Trim(path), 1) = System.IO.Path.DirectorySeparatorChar) Or (Left(Trim(dirName), 1) = System.IO.Path.DirectorySeparatorChar)) Then
        Else
            path = Trim(path) + System.IO.Path.DirectorySeparatorChar
        End If

        newPath = path + dirName

        If ((Right(Trim(newPath), 1) = System.IO.Path.DirectorySeparatorChar)) Then
        Else
            newPath = newPath + System.IO.Path.DirectorySeparatorChar
        End If

        Return newPath
    End Function

End Module
