''' <summary>
''' Windows API declarations that crtlRecorder uses to find and create its AppData folders. Paths
''' are null-terminated narrow strings in byte buffers of MAX_PATH + 1 bytes.
''' </summary>
Public Module WinDll

    ''' <summary>
    ''' Writes the folder selected by nFolder (a CSIDL value, optionally with CSIDL_FLAG_CREATE)
    ''' into pszPath. Returns 0 on success.
    ''' </summary>
    Public Declare Ansi Function SHGetFolderPathA Lib "shell32.dll" (ByVal hwndOwner As IntPtr, ByVal nFolder As Integer, ByVal hToken As IntPtr, ByVal dwFlags As Integer, ByVal pszPath() As Byte) As Integer
    ''' <summary>
    ''' Appends pszMore to pszPath in place, with one separator between them.
    ''' </summary>
    Public Declare Ansi Function PathAppendA Lib "shlwapi.dll" (ByVal pszPath() As Byte, ByVal pszMore() As Byte) As Boolean
    ''' <summary>
    ''' Creates one folder. Returns False when it could not, for example when it already exists.
    ''' </summary>
    Public Declare Ansi Function CreateDirectoryA Lib "kernel32.dll" (ByVal lpPathName() As Byte, ByVal lpSecurityAttributes As IntPtr) As Boolean

End Module
