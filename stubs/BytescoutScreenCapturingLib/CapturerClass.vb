' Stand-in for the Bytescout screen capturer (BytescoutScreenCapturingLib), a Windows COM library
' that can't be had here. It holds small tables of audio devices and codecs, and records no video:
' Run writes a plain-text account of the settings to OutputFileName, Stop adds how long it ran and
' closes the file. It accepts no registration key and always records as an unregistered copy.
Imports System.IO

Namespace BytescoutScreenCapturingLib

    Public Enum CaptureAreaType
        catRegion = 0
    End Enum

    Public Class CapturerClass

        Private ReadOnly audioDeviceNames() As String = {"Stereo Mix", "virtual-audio-capturer"}
        Private ReadOnly audioDeviceLines() As Integer = {0, 2}
        Private ReadOnly videoCodecNames() As String = {"Windows Media Video V7", "Windows Media Video 9"}
        Private ReadOnly audioCodecNames() As String = {"Windows Media Audio Voice 9", "Windows Media Audio 9.2"}
        Private ReadOnly audioCodecFormats()() As String = {
            New String() {"8 kbps, 8 kHz, mono", "16 kbps, 16 kHz, mono"},
            New String() {"64 kbps, 44 kHz, stereo", "128 kbps, 44 kHz, stereo"}}
        Private ReadOnly aviCodecNames() As String = {"Bytescout Lossless"}

        Private audioFormats() As String = audioCodecFormats(0)
        Private writer As StreamWriter
        Private started As DateTime

        Public Property RegistrationName As String = ""
        Public Property RegistrationKey As String = ""
        Public Property CapturingType As CaptureAreaType
        Public Property CaptureRectLeft As Integer
        Public Property CaptureRectTop As Integer
        Public Property CaptureRectWidth As Integer
        Public Property CaptureRectHeight As Integer
        Public Property OutputWidth As Integer
        Public Property OutputHeight As Integer
        ' -1 when the name last given is not a known device.
        Public Property CurrentAudioDevice As Integer = 0
        Public Property FPS As Integer
        Public Property WMVVideoBitrate As Integer
        Public Property CurrentWMVAudioFormat As Integer = 0
        Public Property OutputFileName As String = ""
        Public Property AnimateMouseButtons As Boolean = True
        Public Property AnimateMouseClicks As Boolean = True
        Public Property ShowMouseHotSpot As Boolean = True

        Public ReadOnly Property IsRunning As Boolean
            Get
                Return writer IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property AudioDeviceCount As Integer
            Get
                Return audioDeviceNames.Length
            End Get
        End Property

        Public Property CurrentAudioDeviceName As String
            Get
                Return If(CurrentAudioDevice < 0, "", audioDeviceNames(CurrentAudioDevice))
            End Get
            Set(value As String)
                CurrentAudioDevice = Array.IndexOf(audioDeviceNames, value)
            End Set
        End Property

        Public ReadOnly Property CurrentAudioDeviceLineCount As Integer
            Get
                Return If(CurrentAudioDevice < 0, 0, audioDeviceLines(CurrentAudioDevice))
            End Get
        End Property

        Public ReadOnly Property WMVVideoCodecsCount As Integer
            Get
                Return videoCodecNames.Length
            End Get
        End Property

        Public Function GetWMVVideoCodecName(ByVal index As Integer) As String
            Return videoCodecNames(index)
        End Function

        Private _currentWMVVideoCodecName As String = videoCodecNames(0)
        Public Property CurrentWMVVideoCodecName As String
            Get
                Return _currentWMVVideoCodecName
            End Get
            Set(value As String)
                _currentWMVVideoCodecName = Known(videoCodecNames, value)
            End Set
        End Property

        Private _currentVideoCodecName As String = aviCodecNames(0)
        Public Property CurrentVideoCodecName As String
            Get
                Return _currentVideoCodecName
            End Get
            Set(value As String)
                _currentVideoCodecName = Known(aviCodecNames, value)
            End Set
        End Property

        Public ReadOnly Property WMVAudioCodecsCount As Integer
            Get
                Return audioCodecNames.Length
            End Get
        End Property

        Public Function GetWMVAudioCodecName(ByVal index As Integer) As String
            Return audioCodecNames(index)
        End Function

        ' An unknown name leaves the codec without formats.
        Private _currentWMVAudioCodecName As String = audioCodecNames(0)
        Public Property CurrentWMVAudioCodecName As String
            Get
                Return _currentWMVAudioCodecName
            End Get
            Set(value As String)
                _currentWMVAudioCodecName = value
                Dim index As Integer = Array.IndexOf(audioCodecNames, value)
                audioFormats = If(index < 0, New String() {}, audioCodecFormats(index))
                CurrentWMVAudioFormat = 0
            End Set
        End Property

        Public ReadOnly Property WMVAudioFormatCount As Integer
            Get
                Return audioFormats.Length
            End Get
        End Property

        Public Function GetWMVAudioFormatDescription(ByVal index As Integer) As String
            Return audioFormats(index)
        End Function

        Private Shared Function Known(ByVal names() As String, ByVal name As String) As String
            If Array.IndexOf(names, name) < 0 Then
                Throw New ArgumentException("Unknown codec: " & name)
            End If
            Return name
        End Function

        Public Sub Run()
            If IsRunning Then
                Throw New InvalidOperationException("Already recording")
            End If
            writer = New StreamWriter(OutputFileName, False)
            started = DateTime.Now
            writer.WriteLine("Unregistered copy: no registration key accepted")
            writer.WriteLine("Region: " & CaptureRectLeft & "," & CaptureRectTop & " " & CaptureRectWidth & "x" & CaptureRectHeight)
            writer.WriteLine("Output size: " & OutputWidth & "x" & OutputHeight)
            writer.WriteLine("Frame rate: " & FPS)
            If Path.GetExtension(OutputFileName).ToLower() = ".wmv" Then
                writer.WriteLine("Video codec: " & CurrentWMVVideoCodecName)
                writer.WriteLine("Video bitrate: " & WMVVideoBitrate)
                writer.WriteLine("Audio codec: " & CurrentWMVAudioCodecName)
                writer.WriteLine("Audio format: " & GetWMVAudioFormatDescription(CurrentWMVAudioFormat))
            Else
                writer.WriteLine("Video codec: " & CurrentVideoCodecName)
            End If
            writer.WriteLine("Audio device: " & CurrentAudioDeviceName)
            writer.Flush()
        End Sub

        Public Sub [Stop]()
            If IsRunning Then
                writer.WriteLine("Recorded seconds: " & (DateTime.Now - started).TotalSeconds.ToString("0.000"))
                writer.Close()
                writer = Nothing
            End If
        End Sub

    End Class

End Namespace
