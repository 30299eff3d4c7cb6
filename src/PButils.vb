Option Strict Off
Option Explicit On
Imports System.IO
Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Imports Microsoft.VisualBasic.DateAndTime 'Day() here is the date function, not System.Windows.Forms.Day

''' <summary>
''' Shared helpers for a Windows Forms program: Win32 declarations and constants, wrappers around
''' legacy file-number I/O, path and delimited-field parsing, plane and 3D survey geometry, angle
''' text conversion, number and date formatting, and small window and process helpers. Most routines
''' stand alone. Shared state is limited to a few values: the language file path set by
''' LanguageChange and read by gt, the Seed string used by EncodePassword and DecodePassword,
''' bAppFinishing, and the Static locals in stopwatch and the SERIAL field extractors, which carry a
''' position from one call to the next. File helpers report failure as -1 (PBOpen, PBfileexist)
''' rather than raising, and higher routines such as PBcopy, MkUnique and the single-line file
''' helpers build on those two. Angles pass between routines as radians, with bearings clockwise
''' from the +y axis; asDMS writes the DDD.MM'SS" text form, and ExtractDMS and asRads read it back.
''' </summary>
Module PButils
    ''' <summary>
    ''' Point types for the geometry routines: Bearing treats +y as bearing 0 and +x as pi/2, and
    ''' BrgDistCalc2d moves along sin for x and cos for y to match.
    ''' </summary>
    Public Structure pt2d
        Dim x As Double
        Dim y As Double
    End Structure
    Public Structure spt2d
        Dim x As Single
        Dim y As Single
    End Structure
    Public Structure cpt2d
        Dim x As Short
        Dim y As Short
    End Structure
    Public Structure pt3d
        Dim x As Double
        Dim y As Double
        Dim z As Double
    End Structure
    ''' <summary>
    ''' Mode codes for PBOpen's istat. Select Case compares each value as a whole number and never
    ''' masks it, so pbBINWRONLY (33, one more than pbBINWR) is a separate case and not a
    ''' combination of flags.
    ''' </summary>
    Public Const pbRDONLY As Short = 2
    Public Const pbRDONLYALLOWZERO As Short = 3
    Public Const pbAPPEND As Short = 4
    Public Const pbTRUNC As Short = 8
    Public Const pbBINRDWR As Short = 16
    Public Const pbBINWR As Short = 32
    Public Const pbBINRD As Short = 64
    Public Const pbRDWR As Short = 128
    Public Const pbBINWRONLY As Short = 33
    ''' <summary>
    ''' RADIAN is degrees per radian: asDMS and asGrads multiply by it, and asRads divides by it.
    ''' </summary>
    Public Const pi As Double = 3.14159265358979
    Public Const RADIAN As Double = 57.2957795130823 '=180/PI
    ''' <summary>
    ''' Set to True by PB_AppExit immediately before End.
    ''' </summary>
    Public bAppFinishing As Boolean

    Private Const LOCALE_SSHORTDATE As Integer = 31
    ''' <summary>
    ''' Path of the translation file that gt reads and appends to; it is set only by LanguageChange.
    ''' </summary>
    Dim gstrLangFile As String

    Public Const OPEN_EXISTING As Integer = 3
    Public Const INVALID_HANDLE_VALUE As Short = -1
    Public Const FILE_ATTRIBUTE_DIRECTORY As Integer = &H10
    Public Const MAX_PATH As Integer = 260
    ''' <summary>
    ''' Special hWndInsertAfter values for SetWindowPos; AlwaysOnTop and NotAlwaysOnTop pass TOPMOST
    ''' and NOTOPMOST.
    ''' </summary>
    Public Const HWND_TOP As Short = 0
    Public Const HWND_TOPMOST As Short = -1
    Public Const HWND_BOTTOM As Short = 1
    Public Const HWND_NOTOPMOST As Short = -2
    Public Const SWP_NOMOVE As Integer = &H2
    Public Const SWP_NOSIZE As Integer = &H1
    Public Const SWP_NOACTIVATE As Integer = &H10
    Public Const SWP_SHOWWINDOW As Integer = &H40
    ''' <summary>
    ''' wCmd codes for GetWindow, which select the first, last, next, previous, owner or child
    ''' window relative to the one given.
    ''' </summary>
    Public Const GW_HWNDFIRST As Short = 0
    Public Const GW_HWNDLAST As Short = 1
    Public Const GW_HWNDNEXT As Short = 2
    Public Const GW_HWNDPREV As Short = 3
    Public Const GW_OWNER As Short = 4
    Public Const GW_CHILD As Short = 5

    ''' <summary>
    ''' The A-aliased entry points are the ANSI versions, so ByVal String arguments are marshalled
    ''' as ANSI buffers that the API can fill, as mtGetWindowsDir and GetUserName rely on.
    ''' </summary>
    Public Declare Function PlaySound Lib "winmm.dll" Alias "PlaySoundA" (ByVal lpszName As String, ByVal hModule As Integer, ByVal iSuspend As Integer) As Integer
    Public Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Public Declare Function GetEnvironmentVariable Lib "kernel32" Alias "GetEnvironmentVariableA" (ByVal lpName As String, ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Public Declare Function DeleteFile Lib "kernel32" Alias "DeleteFileA" (ByVal lpFileName As String) As Integer
    Public Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Integer
    Public Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer
    Public Declare Function FindFirstFile Lib "kernel32" Alias "FindFirstFileA" (ByVal lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATA) As Integer
    Public Declare Function FindNextFile Lib "kernel32" Alias "FindNextFileA" (ByVal hFindFile As Integer, ByRef lpFindFileData As WIN32_FIND_DATA) As Integer
    Public Declare Function FindClose Lib "kernel32" Alias "FindClose" (ByVal hFindFile As Integer) As Integer
    Public Declare Function GetTempFileName Lib "kernel32" Alias "GetTempFileNameA" (ByVal lpszPath As String, ByVal lpPrefixString As String, ByVal wUnique As Integer, ByVal lpTempFileName As String) As Integer
    Public Declare Function GetFileAttributes Lib "kernel32" Alias "GetFileAttributesA" (ByVal lpFileName As String) As Integer
    Public Declare Function PathCanonicalize Lib "shlwapi.dll" Alias "PathCanonicalizeA" (ByVal pszBuf As String, ByVal pszPath As String) As Integer
    Public Declare Function GetLocaleInfo Lib "kernel32" Alias "GetLocaleInfoA" (ByVal Locale As Integer, ByVal LCType As Integer, ByVal lpLCData As String, ByVal cchData As Integer) As Integer
    Private Declare Function GetSystemDefaultLCID Lib "kernel32" () As Integer
    Public Declare Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    Public Declare Function GetFileInformationByHandle Lib "kernel32" (ByVal hFile As Integer, ByRef lpFileInformation As BY_HANDLE_FILE_INFORMATION) As Integer
    Public Declare Function SetWindowPosNT Lib "USER32" Alias "SetWindowPos" (ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    Public Declare Function BringWindowToTop Lib "USER32" (ByVal hwnd As Integer) As Integer
    Private Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Public Declare Function BitBlt Lib "gdi32" (ByVal hDestDC As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As Integer, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal dwRop As Integer) As Integer
    Public Declare Function StretchBlt Lib "gdi32" (ByVal hdc As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As Integer, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal nSrcWidth As Integer, ByVal nSrcHeight As Integer, ByVal dwRop As Integer) As Integer
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Private Declare Function GetDesktopWindow Lib "USER32" () As Integer
    Public Declare Function GetWindowRect Lib "USER32" (ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer
    Public Declare Function GetDC Lib "USER32" (ByVal hwnd As Integer) As Integer
    Public Declare Function GetCursorPos Lib "USER32" (ByRef lpPoint As POINT) As Integer
    Public Declare Function ScreenToClient Lib "USER32" (ByVal hwnd As Integer, ByRef lpPoint As POINT) As Integer
    Public Declare Function GetAsyncKeyState Lib "USER32" (ByVal vKey As Integer) As Short
    Public Declare Function APISetFocus Lib "USER32" Alias "SetFocus" (ByVal hwnd As Integer) As Integer
    Public Declare Function GetDriveType Lib "kernel32" Alias "GetDriveTypeA" (ByVal nDrive As String) As Integer
    Public Declare Function SetCapture Lib "USER32" (ByVal hwnd As Integer) As Integer
    Public Declare Function ReleaseCapture Lib "USER32" () As Integer
    Public Declare Function GetPixel Lib "gdi32" (ByVal hdc As Integer, ByVal x As Integer, ByVal y As Integer) As Integer
    Public Declare Function TerminateProcess Lib "kernel32" (ByVal hProcess As Integer, ByVal uExitCode As Integer) As Integer
    Public Declare Function GetWindowThreadProcessId Lib "USER32" (ByVal hwnd As Integer, ByRef lpdwProcessId As Integer) As Integer
    Public Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
    Public Declare Function GetDeviceCaps Lib "gdi32" (ByVal hdc As Integer, ByVal nIndex As Integer) As Integer
    Public Declare Function HtmlHelp Lib "hhctrl.ocx" Alias "HtmlHelpA" (ByVal hwndCaller As Integer, ByVal pszFile As String, ByVal uCommand As Integer, ByVal dwData As Integer) As Integer
    Public Declare Function LoadLibraryEx Lib "kernel32" Alias "LoadLibraryExA" (ByVal lpLibFileName As String, ByVal hFile As Integer, ByVal dwFlags As Integer) As Short
    Public Declare Sub FreeLibrary Lib "kernel32" (ByVal hLibModule As Short)
    Public Declare Function GetLastError Lib "kernel32" () As Integer
    Public Declare Function ClientToScreen Lib "USER32" (ByVal hwnd As Integer, ByRef lpPoint As POINTAPI) As Integer
    Public Declare Function CreatePopupMenu Lib "USER32" () As Integer
    Public Declare Function DrawMenuBar Lib "USER32" (ByVal hwnd As Integer) As Integer
    Public Declare Function TrackPopupMenu Lib "USER32" (ByVal hMenu As Integer, ByVal wFlags As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nReserved As Integer, ByVal hwnd As Integer, ByRef lprc As RECT) As Integer
    Public Declare Function GetMenuString Lib "USER32" Alias "GetMenuStringA" (ByVal hMenu As Integer, ByVal wIDItem As Integer, ByVal lpString As String, ByVal nMaxCount As Integer, ByVal wFlag As Integer) As Integer
    Public Declare Function DestroyMenu Lib "USER32" (ByVal hMenu As Integer) As Integer
    Public Declare Function GetMenu Lib "USER32" (ByVal hwnd As Integer) As Integer
    Public Declare Function GetSubMenu Lib "USER32" (ByVal hMenu As Integer, ByVal nPos As Integer) As Integer
    Public Declare Function PostMessage Lib "USER32" Alias "PostMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Public Declare Function GetFocus Lib "USER32" () As Integer
    Public Declare Function GetWindowText Lib "USER32" Alias "GetWindowTextA" (ByVal hwnd As Integer, ByVal lpString As String, ByVal cch As Integer) As Integer
    Public Declare Function GetWindowTextLength Lib "USER32" Alias "GetWindowTextLengthA" (ByVal hwnd As Integer) As Integer
    Public Declare Function SetForegroundWindow Lib "USER32" (ByVal hwnd As Integer) As Integer
    Public Declare Function GetWindow Lib "USER32" (ByVal hwnd As Integer, ByVal wCmd As Integer) As Integer
    ''' <summary>
    ''' Stands in for the kernel32 call of the same name using Environment.TickCount, milliseconds
    ''' since system start; the count turns negative after about 24.9 days, so compare differences
    ''' rather than absolute values.
    ''' </summary>
    Public Function GetTickCount() As Integer
        GetTickCount = Environment.TickCount
    End Function
    Public Declare Function GetWindowDC Lib "USER32" (ByVal hwnd As Integer) As Integer
    Public Declare Function GetDlgItem Lib "USER32" (ByVal hDlg As Integer, ByVal nIDDlgItem As Integer) As Integer
    Private Declare Function SetWindowText Lib "USER32" Alias "SetWindowTextA" (ByVal hwnd As Integer, ByVal lpString As String) As Integer
    Public Declare Function GetVersionExA Lib "kernel32" (ByRef lpVersionInformation As OSVERSIONINFO) As Short
    Private Declare Function TextOut Lib "gdi32" Alias "TextOutA" (ByVal hdc As Integer, ByVal x As Integer, ByVal y As Integer, ByVal lpString As String, ByVal nCount As Integer) As Integer
    Const transparent As Short = 1
    Private Declare Function SetBkMode Lib "gdi32" (ByVal hdc As Integer, ByVal nBkMode As Integer) As Integer
    Private Declare Function SetTextColor Lib "gdi32" (ByVal hdc As Integer, ByVal crColor As Integer) As Integer
    Private Declare Function CreateFontIndirect Lib "gdi32" Alias "CreateFontIndirectA" (ByRef lpLogFont As LOGFONT) As Integer
    Private Declare Function SelectObject Lib "gdi32" (ByVal hdc As Integer, ByVal hObject As Integer) As Integer
    Public Declare Function DeleteObject Lib "gdi32" (ByVal hObject As Integer) As Integer
    Const LF_FACESIZE As Short = 32
    Const OUT_DEFAULT_PRECIS As Short = 0
    Const DEFAULT_QUALITY As Short = 0
    Const DEFAULT_PITCH As Short = 0
    Const DEFAULT_CHARSET As Short = 1
    Const FF_DONTCARE As Short = 0

    ''' <summary>
    ''' Shell_NotifyIcon actions, plus the NIF flags that say which NOTIFYICONDATA fields (callback
    ''' message, icon, tip) are filled in.
    ''' </summary>
    Public Const NIM_ADD As Integer = 0
    Public Const NIM_MODIFY As Integer = 1
    Public Const NIM_DELETE As Integer = 2
    Public Const WM_MOUSEMOVE As Integer = &H200
    Public Const WM_MOUSELDOWN As Integer = &H201
    Public Const NIF_MESSAGE As Integer = &H1
    Public Const NIF_ICON As Integer = &H2
    Public Const NIF_TIP As Integer = &H4

    Public Declare Function Shell_NotifyIcon Lib "shell32" Alias "Shell_NotifyIconA" (ByVal dwMessage As Integer, ByRef pnid As NOTIFYICONDATA) As Boolean
    Public Declare Function SetLayeredWindowAttributes Lib "USER32" (ByVal hwnd As Integer, ByVal color As Integer, ByVal x As Byte, ByVal alpha As Integer) As Boolean
    Public Declare Function SetWindowLong Lib "USER32" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    Public Declare Function GetWindowLong Lib "USER32" Alias "GetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer
    Public Declare Function CallWindowProc Lib "USER32" Alias "CallWindowProcA" (ByVal lpPrevWndFunc As Integer, ByVal hwnd As Integer, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Public Declare Function GetUserNameA Lib "advapi32.dll" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    ''' <summary>
    ''' LWA_ALPHA makes SetLayeredWindowAttributes apply the alpha byte and LWA_COLORKEY the colour
    ''' key; LWA_BOTH applies both.
    ''' </summary>
    Public Const LWA_COLORKEY As Short = &H1
    Public Const LWA_ALPHA As Short = &H2
    Public Const LWA_BOTH As Short = LWA_COLORKEY Or LWA_ALPHA
    Public Const WS_EX_LAYERED As Integer = &H80000
    Public Const GWL_EXSTYLE As Short = -20

    Public Const BROADCAST_QUERY_DENY As Integer = &H424D5144 ' this is for a message when user wants to do any UI

    Structure FILETIME
        Dim dwLowDateTime As Integer
        Dim dwHighDateTime As Integer
    End Structure
    Structure NOTIFYICONDATA
        Dim cbSize As Integer
        Dim hwnd As Integer
        Dim uID As Integer
        Dim uFlags As Integer
        Dim uCallbackMessage As Integer
        Dim hIcon As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=64), VBFixedString(64)> Dim szTip() As Char
    End Structure
    Structure BY_HANDLE_FILE_INFORMATION
        Dim dwFileAttributes As Integer
        Dim ftCreationTime As FILETIME
        Dim ftLastAccessTime As FILETIME
        Dim ftLastWriteTime As FILETIME
        Dim dwVolumeSerialNumber As Integer
        Dim nFileSizeHigh As Integer
        Dim nFileSizeLow As Integer
        Dim nNumberOfLinks As Integer
        Dim nFileIndexHigh As Integer
        Dim nFileIndexLow As Integer
    End Structure
    ''' <summary>
    ''' getVersion sets dwOSVersionInfoSize to 148: five 4-byte integers (20 bytes) plus the
    ''' 128-character szCSDVersion.
    ''' </summary>
    Public Structure OSVERSIONINFO
        Dim dwOSVersionInfoSize As Integer
        Dim dwMajorVersion As Integer
        Dim dwMinorVersion As Integer
        Dim dwBuildNumber As Integer
        Dim dwPlatformid As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=128), VBFixedString(128)> Dim szCSDVersion() As Char
    End Structure
    Private Structure LOGFONT
        Dim lfHeight As Integer
        Dim lfWidth As Integer
        Dim lfEscapement As Integer
        Dim lfOrientation As Integer
        Dim lfWeight As Integer
        Dim lfItalic As Byte
        Dim lfUnderline As Byte
        Dim lfStrikeOut As Byte
        Dim lfCharSet As Byte
        Dim lfOutPrecision As Byte
        Dim lfClipPrecision As Byte
        Dim lfQuality As Byte
        Dim lfPitchAndFamily As Byte
        ''' <summary>
        ''' ReDim through Initialize gives LF_FACESIZE + 1 elements (indices 0 to 32), because VB
        ''' array bounds include the upper index. Initialize must run before the structure is used.
        ''' </summary>
        <VBFixedArray(LF_FACESIZE)> Dim lfFaceName() As Byte
        Public Sub Initialize()
            ReDim lfFaceName(LF_FACESIZE)
        End Sub
    End Structure

    Public Structure POINT
        Dim x As Integer
        Dim y As Integer
    End Structure
    Public Structure POINTAPI
        Dim x As Integer
        Dim y As Integer
    End Structure
    Private Structure PROCESS_INFORMATION
        Dim hProcess As Integer
        Dim hThread As Integer
        Dim dwProcessId As Integer
        Dim dwThreadID As Integer
    End Structure

    Private Structure STARTUPINFO
        Dim cb As Integer
        Dim lpReserved As String
        Dim lpDesktop As String
        Dim lpTitle As String
        Dim dwX As Integer
        Dim dwY As Integer
        Dim dwXSize As Integer
        Dim dwYSize As Integer
        Dim dwXCountChars As Integer
        Dim dwYCountChars As Integer
        Dim dwFillAttribute As Integer
        Dim dwFlags As Integer
        Dim wShowWindow As Short
        Dim cbReserved2 As Short
        Dim lpReserved2 As Integer
        Dim hStdInput As Integer
        Dim hStdOutput As Integer
        Dim hStdError As Integer
    End Structure
    Public Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
    End Structure
    Private Const SW_SHOWNORMAL As Short = 1
    Public Structure WIN32_FIND_DATA
        Dim dwFileAttributes As Integer
        Dim ftCreationTime As FILETIME
        Dim ftLastAccessTime As FILETIME
        Dim ftLastWriteTime As FILETIME
        Dim nFileSizeHigh As Integer
        Dim nFileSizeLow As Integer
        Dim dwReserved0 As Integer
        Dim dwReserved1 As Integer
        ''' <summary>
        ''' Fixed-length char arrays keep the structure at the size FindFirstFile and FindNextFile
        ''' write into. The name inside ends at the first Chr(0), which StripNulls can cut at.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=260), VBFixedString(260)> Dim cFileName() As Char
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=14), VBFixedString(14)> Dim cAlternate() As Char
    End Structure
    Const NORMAL_PRIORITY_CLASS As Integer = &H20
    Const INFINITE As Short = -1
    Const LOGPIXELSX As Short = 88

    ''' <summary>
    ''' Key for EncodePassword and DecodePassword: the character at position i of Seed, read with
    ''' Val, is the shift applied to character i of the text, so Seed needs a digit for each
    ''' position used.
    ''' </summary>
    Public Seed As String

    Const PROCESS_ALL_ACCESS As Integer = &H1F0FFF
    Public Const HH_HELP_CONTEXT As Integer = &HF
    ''' <summary>
    ''' MF_ENABLED, MF_STRING and MF_UNCHECKED are zero, so ORing them into a flag set changes
    ''' nothing and only shows intent.
    ''' </summary>
    Public Const MF_SEPARATOR As Integer = &H800
    Public Const MF_ENABLED As Integer = &H0
    Public Const MF_STRING As Integer = &H0
    Public Const MF_GRAYED As Integer = &H1
    Public Const MF_CHECKED As Integer = &H8
    Public Const MF_UNCHECKED As Integer = &H0
    Public Const TPM_CENTERALIGN As Integer = &H4
    Public Const TPM_RIGHTALIGN As Integer = &H8
    Public Const TPM_BOTTOMALIGN As Integer = &H20
    Public Const TPM_VCENTERALIGN As Integer = &H10
    Public Const TPM_TOPALIGN As Integer = &H0
    Public Const TPM_LEFTALIGN As Integer = &H0
    ''' <summary>
    ''' With TPM_RETURNCMD, TrackPopupMenu returns the chosen item's command id, or 0 when nothing
    ''' is chosen, instead of posting WM_COMMAND to the owner window.
    ''' </summary>
    Public Const TPM_RETURNCMD As Integer = &H100
    Public Const BM_SETSTATE As Integer = &HF3
    Public Const WM_LBUTTONDOWN As Integer = &H201
    Public Const WM_LBUTTONUP As Integer = &H202
    Public Const WM_COMMAND As Integer = &H111
    Public Const WM_KEYDOWN As Integer = &H100
    Public Const WM_CHAR As Integer = &H102
    Public Const WM_GETTEXTLENGTH As Integer = &HE
    Public Const WM_GETTEXT As Integer = &HD
    Public Const WM_SETTEXT As Integer = &HC
    Public Const WM_POWERBROADCAST As Integer = &H218
    Public Const WM_POWER As Integer = &H48

    Public Const PWR_SUSPENDREQUEST As Short = 1&
    Public Const GWL_WNDPROC As Short = -4&  'Retrieves the address of the window procedure, or a handle representing the address of the window procedure. You must use the CallWindowProc function to call the window procedure.
    Public Const PWR_FAIL As Short = -1

    Public Enum enPowerBroadcastType As Integer
        PBT_APMQUERYSUSPEND = 0 ' Request for permission to suspend
        PBT_APMQUERYSTANDBY = 1 ' Request for permission to place the machine in standby in an APM system
        PBT_APMQUERYSUSPENDFAILED = &H2 ' Suspension request denied
        PBT_APMQUERYSTANDBYFAILED = &H3 ' Standby request denied
        PBT_APMSUSPEND = &H4 ' Operation is suspending
        PBT_APMSTANDBY = &H5
        PBT_APMRESUMECRITICAL = &H6
        PBT_APMRESUMESUSPEND = &H7
        PBT_APMRESUMESTANDBY = &H8
    End Enum

    ''' <summary>
    ''' Probes how many more file numbers can be opened: it opens a fixed test file with pbRDONLY up
    ''' to 501 times, stops at the first -1, then closes the numbers it took. Because pbRDONLY also
    ''' returns -1 for a missing or empty file, the count means something only when that file exists
    ''' and has content.
    ''' </summary>
    Public Function HowManyFilesLeft() As Short
        Dim hFiles(500) As Short
        Dim i As Short
        HowManyFilesLeft = 500
        For i = 0 To 500
            hFiles(i) = PBOpen("c:\test.txt", pbRDONLY, False)
            If hFiles(i) = -1 Then
                HowManyFilesLeft = i - 1
                Exit For
            End If
        Next i
        For i = 0 To HowManyFilesLeft
            FileClose(hFiles(i))
        Next i
    End Function
    ''' <summary>
    ''' Takes a free number from FreeFile and opens the file with the mode and access chosen by
    ''' istat, returning the number or -1. Any open error lands in OpenFailed, which shows a message
    ''' box unless withERRmsg is False. pbRDONLY also treats an empty file as a failure: it closes
    ''' the file and returns -1 without a message, while pbRDONLYALLOWZERO accepts an empty file.
    ''' </summary>
    Public Function PBOpen(ByVal infile As String, ByRef istat As Short, Optional ByRef withERRmsg As Boolean = True) As Short
        Dim hFile As Short
        On Error GoTo OpenFailed
        hFile = FreeFile()
        Select Case istat
            Case pbRDONLY
                FileOpen(hFile, infile, OpenMode.Input)
                If LOF(hFile) = 0 Then
                    FileClose(hFile)
                    PBOpen = -1
                    On Error GoTo 0
                    Exit Function
                End If
                PBOpen = hFile
            Case pbRDONLYALLOWZERO
                FileOpen(hFile, infile, OpenMode.Input)
                PBOpen = hFile
            Case pbAPPEND
                FileOpen(hFile, infile, OpenMode.Append)
                PBOpen = hFile
            Case pbTRUNC
                FileOpen(hFile, infile, OpenMode.Output)
                PBOpen = hFile
            Case pbBINRDWR
                FileOpen(hFile, infile, OpenMode.Random, OpenAccess.ReadWrite)
                PBOpen = hFile
            Case pbBINWR
                FileOpen(hFile, infile, OpenMode.Binary, OpenAccess.ReadWrite)
                PBOpen = hFile
            Case pbBINWRONLY
                FileOpen(hFile, infile, OpenMode.Binary, OpenAccess.Write)
                PBOpen = hFile
            Case pbBINRD
                FileOpen(hFile, infile, OpenMode.Binary, OpenAccess.Read)
                PBOpen = hFile
            Case pbRDWR
                FileOpen(hFile, infile, OpenMode.Random, OpenAccess.ReadWrite)
                PBOpen = hFile
            Case Else
                ' An istat that matches no case takes the same -1 path as a failed open.
                GoTo OpenFailed
        End Select
        GoTo OpenDone
OpenFailed:
        PBOpen = -1
        If withERRmsg Then MsgBox("Error Opening " & infile & vbCrLf & Err.Description)
OpenDone:
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Deletes one file, or every match of a pattern containing '*', with all errors ignored, so a
    ''' missing or locked file simply stays. Dir returns bare names, so each match is joined back
    ''' onto the folder part of the pattern from directorynameonly.
    ''' </summary>
    Public Sub PBkill(ByRef file As String)
        Dim strFile As String
        On Error Resume Next
        If InStr(file, "*") > 0 Then
            strFile = Dir(file)
            Do While strFile <> ""
                Kill(directorynameonly(file) & "\" & strFile)
                ' Dir() with no argument continues the previous listing. Any other Dir call made
                ' inside this loop would restart the listing.
                strFile = Dir()
            Loop
        Else
            Kill(file)
        End If
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Collects the names of folders that Dir lists for strfolder into a pipe-separated list first,
    ''' and only then empties and removes them. PBkill calls Dir itself, which would reset this
    ''' enumeration if deletion happened while listing. A folder that still holds subfolders stays,
    ''' since pbRMDir ignores the failure.
    ''' </summary>
    Public Sub PBkillFolders(ByRef strfolder As String)
        Dim strName As String
        Dim strList As String
        Dim i As Short
        strName = Dir(strfolder, FileAttribute.Directory)
        Do While strName <> ""
            If (strName <> "." And strName <> "..") And (GetAttr(strfolder & "\" & strName) And FileAttribute.Directory) Then strList = strList & strName & "|"
            strName = Dir()
        Loop
        ' Each collected name is followed by exactly one '|', so the count of pipes is the number
        ' of entries and pf(i) reads entry i.
        For i = 0 To GetCharCount(strList, "|") - 1
            strName = pf(i, strList)
            PBkill(strfolder & "\" & strName & "\*.*")
            pbRMDir(strfolder & "\" & strName)
        Next i
    End Sub
    ''' <summary>
    ''' Returns 1 on success and 0 on any error, which the empty eh handler swallows. A wildcard
    ''' source copies each match into the folder part of target under its own name, so target's file
    ''' name part is ignored. A single source must exist with a length above zero, since an empty
    ''' file counts as absent; any existing target is deleted first.
    ''' </summary>
    Public Function PBcopy(ByVal Source As String, ByRef target As String) As Object
        Dim strFile As String
        PBcopy = 0
        On Error GoTo eh
        If InStr(Source, "*") > 0 Then
            strFile = Dir(Source)
            Do While strFile <> ""
                FileCopy(directorynameonly(Source) & "\" & strFile, directorynameonly(target) & "\" & strFile)
                strFile = Dir()
            Loop
        Else
            If Not (PBfileexist(Source) > 0) Then Exit Function
            PBkill(target)
            FileCopy(Source, target)
        End If
        PBcopy = 1
        Exit Function
eh:
    End Function
    ''' <summary>
    ''' Deletes any existing target, then renames Source to it. If the first Rename fails, it waits
    ''' one second and tries once more; an error on that retry is not trapped and passes to the
    ''' caller. Returns 1 after a rename and Nothing when the source is missing or empty.
    ''' </summary>
    Public Function PBrename(ByVal Source As String, ByRef target As String) As Object
        If Not (PBfileexist(Source) > 0) Then Exit Function
        PBkill(target)
        On Error GoTo eh
        Rename(Source, target)
        GoTo Renamed
eh:
        Debug.Print("PBRENAME - TRYING AGAIN")
        PauseForSecs(1)
        Rename(Source, target)
Renamed:
        PBrename = 1
    End Function
    Public Sub PBmkdir(ByRef newdir As String)
        On Error Resume Next
        MkDir(newdir)
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Creates every level of newdir by calling PBmkdir on each prefix that ends before a backslash
    ''' and then on the full path, with existing levels failing silently. For C:\a\b it tries C:,
    ''' then C:\a, then C:\a\b.
    ''' </summary>
    Public Sub PBmkdir2(ByRef newdir As String)
        Dim i As Short
        Dim strDir As String
        i = 0
        Do
            i = InStr(i + 1, newdir, "\")
            If Not (i > 0) Then Exit Do
            strDir = Mid(newdir, 1, i - 1)
            PBmkdir(strDir)
        Loop
        PBmkdir(newdir)
    End Sub
    Public Sub pbRMDir(ByRef olddir As String)
        On Error Resume Next
        RmDir(olddir)
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' True when the last dot is fourth from the end, which means a three-character extension:
    ''' 'plan.dxf' (dot at 5, length 8) passes, but 'a.jpeg' (dot at 2, length 6) does not.
    ''' </summary>
    Public Function isFilename(ByRef strFile As String) As Boolean
        Dim i As Short
        isFilename = False
        i = InStrRev(strFile, ".")
        If i = Len(strFile) - 3 Then isFilename = True
    End Function
    ''' <summary>
    ''' Steps past each backslash in turn and keeps the text after the last one. A path with no
    ''' backslash comes back whole, and 'C:\x\' gives an empty string.
    ''' </summary>
    Public Function filenameonly(ByRef dxffile As String) As String
        Dim i As Short
        i = 0
        Do
            filenameonly = Mid(dxffile, i + 1)
            i = InStr(i + 1, dxffile, "\")
        Loop While i > 0
    End Function
    ''' <summary>
    ''' Text before the last backslash, without the backslash: 'C:\a\b.txt' gives 'C:\a', and a bare
    ''' name gives ''.
    ''' </summary>
    Public Function directorynameonly(ByRef dxffile As String) As String
        Dim i As Short
        directorynameonly = ""
        i = InStrRev(dxffile, "\")
        If i > 0 Then directorynameonly = Mid(dxffile, 1, i - 1)
    End Function
    Public Function foldername(ByRef file As String) As String
        foldername = directorynameonly(file)
    End Function
    ''' <summary>
    ''' Text after the last dot anywhere in the string, so a dot in a folder name counts when the
    ''' file itself has none: 'C:\v1.2\readme' gives '2\readme'.
    ''' </summary>
    Public Function extensiononly(ByRef dxffile As String) As String
        Dim i As Short
        extensiononly = ""
        i = InStrRev(dxffile, ".")
        If i > 0 Then extensiononly = Mid(dxffile, i + 1)
    End Function
    Public Function jfn(ByRef strFilePath As String) As String
        jfn = INIutils.ExtensionChange(filenameonly(strFilePath), "")
    End Function
    ''' <summary>
    ''' Returns the length from FileLen, or -1 when FileLen fails. An empty file returns 0, so the
    ''' callers in this module, which test &gt; 0, treat empty files as absent.
    ''' </summary>
    Public Function PBfileexist(ByRef chkfile As String) As Integer
        On Error GoTo eh
        PBfileexist = FileLen(chkfile)
        On Error GoTo 0
        Exit Function
eh:
        On Error GoTo 0
        PBfileexist = -1
    End Function
    ''' <summary>
    ''' Waits by looping on VB.Timer (seconds since midnight) and calling DoEvents, so forms keep
    ''' painting and event handlers can run during the pause. A pause of 0.1 s or less just pumps
    ''' messages once.
    ''' </summary>
    Public Sub PauseForSecs(ByRef PauseTime As Single)
        Dim Start As Single
        If PauseTime <= 0.1 Then
            System.Windows.Forms.Application.DoEvents()
        Else
            Start = VB.Timer
            Do While VB.Timer < Start + PauseTime
                System.Windows.Forms.Application.DoEvents()
                If VB.Timer < Start Then Start = TimeOfDay.ToOADate()
            Loop
        End If
    End Sub
    ''' <summary>
    ''' Squared plan distance with z ignored, enough for comparing distances: (0,0) to (3,4) gives
    ''' 25.
    ''' </summary>
    Public Function Qdist(ByRef p1 As pt3d, ByRef p2 As pt3d) As Double
        Dim dx As Double, dy As Double
        dx = p1.x - p2.x
        dy = p1.y - p2.y
        Qdist = dx * dx + dy * dy
    End Function
    Public Function Qdist2(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double) As Double
        Dim dx As Double, dy As Double
        dx = x1 - x2
        dy = y1 - y2
        Qdist2 = dx * dx + dy * dy
    End Function
    Public Function dist(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double) As Double
        Dim dx As Double, dy As Double
        dx = x1 - x2
        dy = y1 - y2
        dist = Math.Sqrt(dx * dx + dy * dy)
    End Function
    Public Function distPT(ByRef p1 As pt3d, ByRef p2 As pt3d) As Double
        distPT = dist(p1.x, p1.y, p2.x, p2.y)
    End Function
    Public Function AveragePts(ByRef p1 As pt3d, ByRef p2 As pt3d) As pt3d
        AveragePts.x = (p1.x + p2.x) / 2
        AveragePts.y = (p1.y + p2.y) / 2
        AveragePts.z = (p1.z + p2.z) / 2
    End Function
    Public Function dist3d(ByRef x1 As Double, ByRef y1 As Double, ByRef z1 As Double, ByRef x2 As Double, ByRef y2 As Double, ByRef z2 As Double) As Double
        Dim dx As Double, dy As Double, dz As Double
        dx = x1 - x2
        dy = y1 - y2
        dz = z1 - z2
        dist3d = Math.Sqrt(dx * dx + dy * dy + dz * dz)
    End Function
    ''' <summary>
    ''' Signed turn from b1 to b2, folded by whole turns into -pi..pi. With b1 at 350 degrees and b2
    ''' at 10 degrees the raw difference of -340 becomes +20.
    ''' </summary>
    Public Function DiffinBrgs(ByRef b1 As Double, ByRef b2 As Double) As Double
        Dim dDiff As Double
        dDiff = b2 - b1
        Do While dDiff > pi
            dDiff = dDiff - 2 * pi
        Loop
        Do While dDiff < -pi
            dDiff = dDiff + 2 * pi
        Loop
        DiffinBrgs = dDiff
    End Function
    ''' <summary>
    ''' Whole-circle bearing in radians from point 1 to point 2, clockwise from +y. The axis cases
    ''' return early, which also keeps dx/dy from dividing by zero; otherwise atan|dx/dy| is placed
    ''' in its quadrant. For dx=1, dy=-1, atan 1 = pi/4 and pi - pi/4 gives 3pi/4. Coincident points
    ''' give 0, with a message only when bWithWarning is set.
    ''' </summary>
    Public Function Bearing(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, Optional ByRef bWithWarning As Boolean = False) As Double
        Dim dx As Double, dy As Double
        Dim brg As Double
        dx = Val(CStr(x2)) - Val(CStr(x1))
        dy = Val(CStr(y2)) - Val(CStr(y1))
        If dx = 0 Then
            If dy >= 0 Then
                If dy = 0 And bWithWarning Then MsgBox("RO sameas Occupied - assuming 0")
                Bearing = 0
                Exit Function
            End If
            If dy < 0 Then
                Bearing = pi
                Exit Function
            End If
        End If
        If dy = 0 Then
            If dx > 0 Then
                Bearing = pi / 2
                Exit Function
            End If
            If dx < 0 Then
                Bearing = 3 * pi / 2
                Exit Function
            End If
        End If
        brg = Math.Abs(Math.Atan(dx / dy))
        If dx > 0 Then
            If dy < 0 Then brg = pi - brg
        End If
        If dx < 0 Then
            If dy < 0 Then brg = pi + brg
            If dy > 0 Then brg = 2 * pi - brg
        End If
        Bearing = brg
    End Function
    Public Function BearingPT(ByRef p1 As pt3d, ByRef p2 As pt3d) As Double
        BearingPT = Bearing(p1.x, p1.y, p2.x, p2.y)
    End Function
    ''' <summary>
    ''' Moves hdist along bearing radha, putting sin into x and cos into y: bearing pi/2 and 10 adds
    ''' 10 to x only. The outputs may be the same variables as the inputs, as in ChainageCalc,
    ''' because x is written only after it is read and y is read before it is written.
    ''' </summary>
    Public Sub BrgDistCalc2d(ByRef e1 As Double, ByRef n1 As Double, ByRef radha As Double, ByRef hdist As Double, ByRef nE As Double, ByRef nN As Double)
        nE = e1 + Math.Sin(radha) * hdist
        nN = n1 + Math.Cos(radha) * hdist
    End Sub
    ''' <summary>
    ''' radVa is measured from the vertical: a slope of 100 at pi/2 is 100 horizontal, and vdistSF
    ''' gives 0 vertical for the same values.
    ''' </summary>
    Public Function hdistSF(ByRef sd As Double, ByRef radVa As Double) As Double
        hdistSF = sd * Math.Sin(radVa)
    End Function
    Public Function vdistSF(ByRef sd As Double, ByRef radVa As Double) As Double
        vdistSF = sd * Math.Cos(radVa)
    End Function
    ''' <summary>
    ''' Mid-angle along the shorter arc. The difference is folded once into -pi..pi, half of it is
    ''' stepped back from a2, and Normalize maps the result into 0..2pi. For 350 and 10 degrees,
    ''' -340 becomes 20, and 10 - 10 gives 0.
    ''' </summary>
    Public Function meanAng(ByRef a1 As Double, ByRef a2 As Double) As Double
        Dim dDiff As Double
        dDiff = a2 - a1
        If dDiff > pi Then dDiff = dDiff - 2 * pi
        If dDiff < -pi Then dDiff = dDiff + 2 * pi
        meanAng = Normalize(a2 - dDiff / 2)
    End Function
    ''' <summary>
    ''' Polar to coordinates from a station at (e1,n1,z1). The horizontal distance sd·sin(radVa) is
    ''' multiplied by the scale factor sf and laid along radha. The height change sd·cos(radVa) is
    ''' not scaled. Results come back through nE, nN and nZ.
    ''' </summary>
    Public Function BrgDistCalcSF(ByRef e1 As Double, ByRef n1 As Double, ByRef z1 As Double, ByRef radha As Double, ByRef radVa As Double, ByRef sd As Double, ByRef nE As Double, ByRef nN As Double, ByRef nZ As Double, Optional ByRef sf As Double = 1) As Double
        Dim hd As Double
        hd = hdistSF(sd, radVa) * sf
        nE = e1 + Math.Sin(radha) * hd
        nN = n1 + Math.Cos(radha) * hd
        nZ = z1 + sd * Math.Cos(radVa)
    End Function
    ''' <summary>
    ''' Same computation, written into the fields of the returned pt3d.
    ''' </summary>
    Public Function BrgDistCalc(ByRef o As pt3d, ByRef radha As Double, ByRef radVa As Double, ByRef sd As Double, Optional ByRef sf As Double = 1) As pt3d
        BrgDistCalcSF(o.x, o.y, o.z, radha, radVa, sd, BrgDistCalc.x, BrgDistCalc.y, BrgDistCalc.z, sf)
    End Function
    ''' <summary>
    ''' Parses angle text into degrees, minutes, seconds and a four-digit fraction of a second;
    ''' returns False for empty text or when a part will not convert. The degree mark is the first
    ''' of °, o, . or Chr(127) found, in that order. The ' and " marks are removed and eight zeros
    ''' appended, so the parts after the mark are read at fixed widths of 2, 2 and 4. ang is ByRef
    ''' and rewritten in place, so a caller's variable changes unless it passes a copy, as asRads
    ''' does through ByVal.
    ''' </summary>
    Public Function ExtractDMS(ByRef ang As String, ByRef strsign As String, ByRef d As Short, ByRef m As Short, ByRef s As Short, ByRef ds As Short) As Boolean
        Dim iDeg As Short
        Dim iMin As Short
        Dim iSec As Short
        ExtractDMS = False
        strsign = ""
        If ang = "" Then Exit Function
        If Mid(ang, 1, 1) = "-" Then
            strsign = "-"
            ang = Mid(ang, 2)
        End If
        iDeg = InStr(ang, "°")
        If iDeg = 0 Then iDeg = InStr(ang, "o")
        If iDeg = 0 Then iDeg = InStr(ang, ".")
        If iDeg = 0 Then iDeg = InStr(ang, Chr(127))
        ' Text that starts with the mark, such as '.3015', gets a leading zero so degrees read as
        ' 0. Digits after the mark are minutes, not a decimal fraction: '-0.3' gives sign '-', 0
        ' degrees and 30 minutes.
        If iDeg = 1 Then
            ang = "0" & ang
            iDeg = 2
        End If
        ' With no mark at all, the whole text is degrees: '45' becomes '45.' and reads as 45
        ' degrees, 0 minutes, 0 seconds.
        If iDeg = 0 Then
            ang = ang & "."
            iDeg = Len(ang)
        End If
        iMin = InStr(ang, "'")
        If iMin <> 0 Then ang = Mid(ang, 1, iMin - 1) & Mid(ang, iMin + 1)
        iSec = InStr(ang, """")
        If iSec <> 0 Then ang = Mid(ang, 1, iSec - 1) & Mid(ang, iSec + 1)
        ang = ang & "00000000"
        On Error GoTo eh
        d = CShort(Mid(ang, 1, iDeg - 1))
        m = CShort(Mid(ang, iDeg + 1, 2))
        s = CShort(Mid(ang, iDeg + 3, 2))
        ds = CShort(Mid(ang, iDeg + 5, 4))
        ExtractDMS = True
        Exit Function
eh:
    End Function
    ''' <summary>
    ''' Formats radians as DDD.MM'SS", with degrees padded to three digits, plus iDecimals digits of
    ''' seconds fraction when bdsecs is set. Rounding carries upward: 60 seconds become 0 with one
    ''' more minute, 60 minutes become one more degree, and 360 wraps to 0. These carries also
    ''' absorb floating error such as 44.9999999 degrees, which would otherwise print 60 seconds.
    ''' </summary>
    Public Function asDMS(ByVal rad As Double, Optional ByRef bdsecs As Boolean = False, Optional ByRef iDecimals As Short = 4) As String
        Dim ang As Double
        Dim d As Short, m As Short, s As Short, ds As Short
        Dim strSign As String
        strSign = ""
        asDMS = ""
        Do While rad > 2 * pi
            rad = rad - 2 * pi
        Loop
        ' Only values above one turn are reduced. A negative angle is printed as its magnitude
        ' after '-', so -pi/2 gives -090.00'00".
        If rad < 0 Then
            strSign = "-"
            rad = -rad
        End If
        ang = rad * RADIAN
        d = Int(ang)
        ang = (ang - d) * 60
        m = Int(ang)
        ang = (ang - m) * 60
        If Not bdsecs Then
            s = Int(ang + 0.5)
            ds = 0
        Else
            s = Int(ang)
            ds = CShort((ang - s) * 10 ^ iDecimals)
        End If
        If ds = 10 ^ iDecimals Then
            ds = 0
            s = s + 1
        End If
        If s = 60 Then
            s = 0
            m = m + 1
        End If
        If m = 60 Then
            m = 0
            d = d + 1
        End If
        If d = 360 Then d = 0
        asDMS = strSign & Right("000" & d, 3) & "." & Right("00" & m, 2) & "'" & Right("00" & s, 2) & """"
        ' The fraction follows the closing quote: 12.3456 s with four decimals prints 12"3456.
        ' ExtractDMS pads with zeros and reads back exactly four digits, so fewer decimals
        ' round-trip and digits beyond four are dropped.
        If bdsecs Then asDMS = asDMS & VB6.Format(ds, New String("0"c, iDecimals))
    End Function
    ''' <summary>
    ''' Turns DMS text (see ExtractDMS) into degrees and decimal minutes, ddmm.mmmmmm for latitude
    ''' or dddmm.mmmmmm otherwise, with a hemisphere letter chosen by the sign. Seconds become six
    ''' digits of a minute's fraction: 30 s is .500000, so 51.2030" gives 5120.500000,N. No text
    ''' comes back when the input will not parse, and strLat is rewritten by ExtractDMS.
    ''' </summary>
    Public Function asGGA(ByRef strLat As String, ByRef bisLat As Boolean) As String
        Dim d As Short, m As Short, s As Short, ds As Short
        Dim secs As Double
        Dim strSign As String
        If Not ExtractDMS(strLat, strSign, d, m, s, ds) Then Exit Function
        secs = s + ds / 10000
        asGGA = VB6.Format(d, IIf(bisLat, "00", "000")) & VB6.Format(m, "00") & "." & VB6.Format(secs / 60 * 1000000, "000000")
        If bisLat Then
            If strSign = "-" Then
                asGGA = asGGA & ",S"
            Else
                asGGA = asGGA & ",N"
            End If
        Else
            If strSign = "-" Then
                asGGA = asGGA & ",W"
            Else
                asGGA = asGGA & ",E"
            End If
        End If
    End Function
    ''' <summary>
    ''' Degrees divided by 0.9 are gradians, 400 to a turn, so pi/2 prints as about 100. The value
    ''' is unrounded CStr text.
    ''' </summary>
    Public Function asGrads(ByVal rad As Double) As String
        Dim ang As Double
        Dim strSign As String
        strSign = ""
        asGrads = ""
        Do While rad > 2 * pi
            rad = rad - 2 * pi
        Loop
        If rad < 0 Then
            strSign = "-"
            rad = -rad
        End If
        ang = rad * RADIAN
        ang = ang / 0.9
        asGrads = strSign & CStr(ang)
    End Function
    ''' <summary>
    ''' Radians times 180·3600/pi give arc-seconds, rounded to iDecimals places by formatting and
    ''' parsing back: 1 radian is about 206264.8 s, which is 206265 with no decimals.
    ''' </summary>
    Public Function asSecs(ByVal dRads As Double, Optional ByRef iDecimals As Short = 0) As Double
        Dim secs As Double
        secs = dRads * 180 * 60 * 60 / pi
        asSecs = CDbl(VB6.Format(secs, "0." & StrDup(iDecimals, "0")))
    End Function
    ''' <summary>
    ''' Inverse of asDMS through ExtractDMS: '12.3045' reads as 12 + 30/60 + 45/3600 = 12.5125
    ''' degrees, then divided by RADIAN. Text that will not parse gives 0.
    ''' </summary>
    Public Function asRads(ByVal ang As String) As Double
        Dim dDeg As Double
        Dim d As Short, m As Short, s As Short, ds As Short
        Dim strSign As String
        asRads = 0
        If Not ExtractDMS(ang, strSign, d, m, s, ds) Then Exit Function
        dDeg = d + m / 60 + (s + ds / 10000) / 3600
        If strSign = "-" Then dDeg = -1 * dDeg
        asRads = dDeg / RADIAN
    End Function
    ''' <summary>
    ''' Folds by whole turns into 0..2pi. Exactly 2pi stays 2pi, because only values above it are
    ''' reduced.
    ''' </summary>
    Public Function Normalize(ByRef rad As Double) As Double
        Normalize = rad
        Do While Normalize > 2 * pi
            Normalize = Normalize - 2 * pi
        Loop
        Do While Normalize < 0
            Normalize = Normalize + 2 * pi
        Loop
    End Function
    ''' <summary>
    ''' Everything after the fieldnum-th delimiter, that is, field fieldnum onward: 'a,b,c' with 1
    ''' gives 'b,c', and 0 gives the whole line. Asking past the last delimiter gives ''.
    ''' </summary>
    Public Function ExtractRemaining(ByRef fieldnum As Short, ByRef TextLine As String, Optional ByRef delim As String = ",") As String
        Dim i, pos As Object
        ExtractRemaining = ""
        pos = 0
        For i = 1 To fieldnum
            pos = InStr(pos + 1, TextLine, delim)
            If pos = 0 Then Exit Function
        Next i
        ExtractRemaining = Mid(TextLine, pos + 1)
    End Function
    ''' <summary>
    ''' Zero-based field fieldnum: the loop walks to the fieldnum-th delimiter, and the field runs
    ''' to the next delimiter or to the end of the line. 'a,b,,d' gives 'a', 'b', '' and 'd' for 0
    ''' to 3, and '' for 4 or more.
    ''' </summary>
    Public Function GenericExtractField(ByRef fieldnum As Short, ByRef TextLine As String, ByRef delim As String) As String
        Dim i, pos As Object
        Dim nextpos As Integer
        GenericExtractField = ""
        pos = 0
        For i = 1 To fieldnum
            pos = InStr(pos + 1, TextLine, delim)
            If pos = 0 Then Exit Function
        Next i
        nextpos = InStr(pos + 1, TextLine, delim)
        If nextpos = 0 Then nextpos = Len(TextLine) + 1
        GenericExtractField = Mid(TextLine, pos + 1, nextpos - pos - 1)
    End Function
    ''' <summary>
    ''' Same walk with Integer field numbers and positions.
    ''' </summary>
    Public Function GenericExtractFieldLONG(ByRef fieldnum As Integer, ByRef TextLine As String, ByRef delim As String) As String
        Dim i As Integer
        Dim pos As Integer
        Dim nextpos As Integer
        GenericExtractFieldLONG = ""
        pos = 0
        For i = 1 To fieldnum
            pos = InStr(pos + 1, TextLine, delim)
            If pos = 0 Then Exit Function
        Next i
        nextpos = InStr(pos + 1, TextLine, delim)
        If nextpos = 0 Then nextpos = Len(TextLine) + 1
        GenericExtractFieldLONG = Mid(TextLine, pos + 1, nextpos - pos - 1)
    End Function
    ''' <summary>
    ''' Reads fields in sequence without rescanning the line. Field 0 starts a line, and the Static
    ''' nLastPos keeps the position of the delimiter after the last field returned, so any nonzero
    ''' fieldnum returns the next field whatever number is passed. 'a,b,c' read as 0, 1, 2 gives a,
    ''' b and c, then ''. Callers must go in order on one line at a time, and the position is shared
    ''' by every caller of this function.
    ''' </summary>
    Public Function SERIALGenericExtractField(ByRef fieldnum As Short, ByRef TextLine As String, ByRef delim As String) As String
        Static nLastPos As Integer
        Dim pos As Object
        Dim nextpos As Integer
        SERIALGenericExtractField = ""
        If fieldnum = 0 Then
            pos = 0
        Else
            pos = InStr(nLastPos, TextLine, delim)
            If pos = 0 Then Exit Function
        End If
        nextpos = InStr(pos + 1, TextLine, delim)
        If nextpos = 0 Then nextpos = Len(TextLine) + 1
        SERIALGenericExtractField = Mid(TextLine, pos + 1, nextpos - pos - 1)
        nLastPos = nextpos
    End Function
    ''' <summary>
    ''' Integer variant; its Static position is separate from the Short one's.
    ''' </summary>
    Public Function SERIALGenericExtractFieldLONG(ByRef fieldnum As Integer, ByRef TextLine As String, ByRef delim As String) As String
        Static nLastPos As Integer
        Dim pos As Integer
        Dim nextpos As Integer
        SERIALGenericExtractFieldLONG = ""
        If fieldnum = 0 Then
            pos = 0
        Else
            pos = InStr(nLastPos, TextLine, delim)
            If pos = 0 Then Exit Function
        End If
        nextpos = InStr(pos + 1, TextLine, delim)
        If nextpos = 0 Then nextpos = Len(TextLine) + 1
        SERIALGenericExtractFieldLONG = Mid(TextLine, pos + 1, nextpos - pos - 1)
        nLastPos = nextpos
    End Function
    ''' <summary>
    ''' Hides commas as '-comma-' so text can sit inside one comma-separated field, and
    ''' MakeDangerString reverses this. Text that already contained '-comma-' comes back with a real
    ''' comma.
    ''' </summary>
    Public Function MakeSafeString(ByRef str As String) As String
        MakeSafeString = Replace(str, ",", "-comma-")
    End Function
    Public Function MakeDangerString(ByRef str As String) As String
        MakeDangerString = Replace(str, "-comma-", ",")
    End Function
    Public Function ExtractField(ByRef fieldnum As Short, ByRef TextLine As String) As String
        ExtractField = GenericExtractField(fieldnum, TextLine, ",")
    End Function
    Public Function ef(ByRef fieldnum As Short, ByRef TextLine As String) As String
        ef = GenericExtractField(fieldnum, TextLine, ",")
    End Function
    ''' <summary>
    ''' Pipe-separated variant, used here for the folder list built by PBkillFolders.
    ''' </summary>
    Public Function pf(ByRef fieldnum As Short, ByRef TextLine As String) As String
        pf = GenericExtractField(fieldnum, TextLine, "|")
    End Function
    ''' <summary>
    ''' Val reads leading spaces and a number and stops at the first other character: ' 12.5m' gives
    ''' 12.5, and a field that does not start with a number gives 0.
    ''' </summary>
    Public Function nef(ByRef fieldnum As Short, ByRef TextLine As String) As Double
        On Error Resume Next
        nef = Val(GenericExtractField(fieldnum, TextLine, ","))
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Length of comma field fieldnum without extracting it. Field 0 is the length up to the first
    ''' comma, or the whole string when there is none; a field past the last comma gives -1, and an
    ''' empty string gives 0.
    ''' </summary>
    Public Function Lenef(ByRef fieldnum As Short, ByRef str As String) As Short
        Dim pos As Short
        Dim i As Short
        Dim nextpos As Short
        Dim delim As String
        If Len(str) = 0 Then Exit Function
        delim = ","
        If fieldnum = 0 Then
            Lenef = InStr(1, str, delim) - 1
            If Lenef = -1 Then Lenef = Len(str)
        Else
            Lenef = -1
            pos = 0
            For i = 1 To fieldnum
                pos = InStr(pos + 1, str, delim)
                If pos = 0 Then Exit Function
            Next i
            nextpos = InStr(pos + 1, str, delim)
            If nextpos = 0 Then nextpos = Len(str) + 1
            Lenef = nextpos - pos - 1
        End If
    End Function
    ''' <summary>
    ''' Replaces comma field fieldnum and keeps the delimiters around it: 'a,b,c' with field 1 and
    ''' 'X' gives 'a,X,c', and field 0 gives 'X,b,c'. With too few commas the line comes back
    ''' unchanged.
    ''' </summary>
    Public Function ReplaceField(ByRef fieldnum As Short, ByVal TextLine As String, ByVal strNew As Object) As String
        Dim i, pos As Object
        Dim nextpos As Short
        Dim delim As String
        delim = ","
        ReplaceField = TextLine
        pos = 0
        For i = 1 To fieldnum
            pos = InStr(pos + 1, TextLine, delim)
            If pos = 0 Then Exit Function
        Next i
        nextpos = InStr(pos + 1, TextLine, delim)
        ReplaceField = Mid(TextLine, 1, pos) & strNew
        If nextpos <> 0 Then ReplaceField = ReplaceField & Mid(TextLine, nextpos)
    End Function
    ''' <summary>
    ''' Reads one character at a time with FileGet into the one-character ch, so the file must be
    ''' open for FileGet (binary). CR and LF end a line only once some text has been gathered. Blank
    ''' lines, and the LF left over from a CRLF pair, are therefore skipped instead of being
    ''' returned as empty lines.
    ''' </summary>
    Public Function PBLineInput(ByRef h As Short) As String
        Dim strLine As String
        Dim ch As String
        Dim bDone As Boolean
        PBLineInput = ""
        strLine = ""
        bDone = False
        ch = New String(" "c, 1)
        Do
            FileGet(h, ch)
            If Asc(ch) = 13 Or Asc(ch) = 10 Then
                If Len(strLine) > 0 Then bDone = True
            Else
                strLine = strLine & ch
            End If
        Loop While Not EOF(h) And Not bDone
        PBLineInput = strLine
    End Function
    ''' <summary>
    ''' Reads 1024-character blocks from the current Seek position until one contains an LF, or
    ''' failing that a CR, and keeps the text before it. It then seeks to one past the break so the
    ''' next call starts on the following line. In CRLF text the LF is found first, so the CR stays
    ''' at the end of the returned line. The Static buffer is reused across calls.
    ''' </summary>
    Public Function PBUnixLineInput(ByRef h As Short) As String
        Static strBuffer As VB6.FixedLengthString = New VB6.FixedLengthString(1024)
        Dim i As Short
        Dim nStart As Integer
        nStart = Seek(h)
        PBUnixLineInput = ""
        Do
            FileGet(h, strBuffer.Value)
            i = InStr(strBuffer.Value, vbLf)
            If i = 0 Then i = InStr(strBuffer.Value, vbCr)
            If i = 0 Then
                PBUnixLineInput = PBUnixLineInput & strBuffer.Value
            Else
                PBUnixLineInput = PBUnixLineInput & Mid(strBuffer.Value, 1, i - 1)
            End If
        Loop While Not EOF(h) And i = 0
        Seek(h, nStart + Len(PBUnixLineInput) + 1)
    End Function
    ''' <summary>
    ''' Reads the next line into inputline in chunks of up to 512 characters starting at the current
    ''' position. The line is cut at the first LF, or at a CR that is not the last character read,
    ''' since such a CR may be the first half of a CRLF split across chunks. A CR just before the LF
    ''' is dropped, and the position is set one past the break, so CRLF, LF and CR files all read
    ''' line by line. At end of file the line is empty; with no break, the rest of the file is
    ''' returned.
    ''' </summary>
    Public Sub myLineInput(ByRef hMifFile As Short, ByRef inputline As String)
        Dim i As Integer
        Dim nLOF As Integer
        Dim nStart As Integer
        Dim nPos As Integer
        Dim nChunk As Integer
        Dim ch As String
        On Error GoTo eh
        nStart = Seek(hMifFile)
        nLOF = LOF(hMifFile)
        inputline = ""
        GoTo CheckEnd
ReadChunk:
        nPos = Seek(hMifFile)
        nChunk = nLOF - nPos + 1
        If nChunk > 512 Then nChunk = 512
        inputline = inputline & InputString(hMifFile, nChunk)
FindEnd:
        i = InStr(inputline, vbLf)
        If i = 0 Then
            i = InStr(inputline, vbCr)
            If i = Len(inputline) Then i = 0
        End If
CheckEnd:
        If i = 0 And Not EOF(hMifFile) Then GoTo ReadChunk
        If i > 0 Then
            inputline = Left(inputline, i - 1)
            If Right(inputline, 1) = vbCr Then inputline = Left(inputline, Len(inputline) - 1)
            Seek(hMifFile, nStart + i)
        End If
        Exit Sub
' If InputString fails, the chunk is reread from its start one character at a time, and the search
' for the break then resumes.
eh:
        Seek(hMifFile, nPos)
        Do While Not EOF(hMifFile)
            ch = InputString(hMifFile, 1)
            If Not (Asc(ch) = -1) Then inputline = inputline & ch
        Loop
        GoTo FindEnd
    End Sub
    ''' <summary>
    ''' The API writes the path followed by Chr(0) into the 128-character buffer, and only the text
    ''' before the null is kept.
    ''' </summary>
    Public Function mtGetWindowsDir() As String
        Dim strBuf As New VB6.FixedLengthString(128)
        Dim i As Short
        GetWindowsDirectory(strBuf.Value, 128)
        i = InStr(strBuf.Value, Chr(0))
        mtGetWindowsDir = Mid(strBuf.Value, 1, i - 1)
    End Function
    ''' <summary>
    ''' Only direct children of the form are checked, so 'btn' controls inside panels or group boxes
    ''' stay enabled.
    ''' </summary>
    Public Sub DisableButtons(ByRef frm As System.Windows.Forms.Form)
        Dim i As Short
        Dim ctl As System.Windows.Forms.Control
        For i = 0 To frm.Controls.Count - 1
            ctl = frm.Controls(i)
            If Mid(ctl.Name, 1, 3) = "btn" Then ctl.Enabled = False
        Next i
    End Sub
    ''' <summary>
    ''' SWP_NOMOVE and SWP_NOSIZE make SetWindowPos change only the z-order, so the zero position
    ''' and size are ignored.
    ''' </summary>
    Public Sub AlwaysOnTop(ByRef hwnd As Integer)
        On Error Resume Next
        SetWindowPosNT(hwnd, HWND_TOPMOST, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE)
        On Error GoTo 0
    End Sub
    Public Sub AlwaysOnAppTop(ByRef hwnd As Integer)
        On Error Resume Next
        BringWindowToTop(hwnd)
        On Error GoTo 0
    End Sub
    Public Sub NotAlwaysOnTop(ByRef hwnd As Integer)
        On Error Resume Next
        SetWindowPosNT(hwnd, HWND_NOTOPMOST, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE)
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Codes 48 to 57 are the ASCII digits '0' to '9'.
    ''' </summary>
    Public Function AnyDigits(ByRef str As String) As Boolean
        Dim n As Short
        Dim i As Short
        n = Len(str)
        AnyDigits = False
        For i = 1 To n
            If Asc(Mid(str, i, 1)) >= 48 And Asc(Mid(str, i, 1)) < 58 Then
                AnyDigits = True
                Exit For
            End If
        Next i
    End Function
    ''' <summary>
    ''' Keeps every character that is not an ASCII digit: 'A12B' gives 'AB'.
    ''' </summary>
    Public Function RemoveDigits(ByRef str As String) As String
        Dim n As Short
        Dim i As Short
        n = Len(str)
        RemoveDigits = ""
        For i = 1 To n
            If Asc(Mid(str, i, 1)) < 48 Or Asc(Mid(str, i, 1)) > 57 Then RemoveDigits = RemoveDigits & Mid(str, i, 1)
        Next i
    End Function
    ''' <summary>
    ''' Tests only the first character. For these single-character tests an empty string makes Asc
    ''' raise an error.
    ''' </summary>
    Public Function isdigit(ByRef str As String) As Boolean
        isdigit = True
        If Asc(Mid(str, 1, 1)) < 48 Or Asc(Mid(str, 1, 1)) > 57 Then isdigit = False
    End Function
    ''' <summary>
    ''' ASCII letters and digits only; accented letters count as neither.
    ''' </summary>
    Public Function isAlphaNum(ByRef str As String) As Boolean
        isAlphaNum = False
        If Asc(Mid(str, 1, 1)) >= 48 And Asc(Mid(str, 1, 1)) <= 57 Then isAlphaNum = True
        If Asc(Mid(str, 1, 1)) >= 65 And Asc(Mid(str, 1, 1)) <= 90 Then isAlphaNum = True
        If Asc(Mid(str, 1, 1)) >= 97 And Asc(Mid(str, 1, 1)) <= 122 Then isAlphaNum = True
    End Function
    Public Function isalpha(ByRef str As String) As Boolean
        isalpha = False
        If Asc(Mid(str, 1, 1)) >= 65 And Asc(Mid(str, 1, 1)) <= 90 Then isalpha = True
        If Asc(Mid(str, 1, 1)) >= 97 And Asc(Mid(str, 1, 1)) <= 122 Then isalpha = True
    End Function
    ''' <summary>
    ''' Also accepts '.' and '-' anywhere, so '1-2.3' passes, and an empty string returns True.
    ''' </summary>
    Public Function AllDigits(ByRef str As String) As Boolean
        Dim n As Short
        Dim i As Short
        n = Len(str)
        AllDigits = True
        For i = 1 To n
            If Asc(Mid(str, i, 1)) < 48 Or Asc(Mid(str, i, 1)) >= 58 Then
                If Mid(str, i, 1) <> "." And Mid(str, i, 1) <> "-" Then
                    AllDigits = False
                    Exit For
                End If
            End If
        Next i
    End Function
    ''' <summary>
    ''' Returns the last run of digits, found by scanning from the end: 'AB12C34' gives '34' and
    ''' 'A12' gives '12'. It returns '' when there are no digits, or when a space comes before that
    ''' run, as in 'Pt 12'. A space after the digits does not matter.
    ''' </summary>
    Public Function GetStringNumber(ByRef str As String) As String
        Dim iStart As Short, i As Short
        Dim n As Short
        Dim iEnd As Short
        Dim iSpace As Short
        n = Len(str)
        iStart = 1
        iEnd = -1
        For i = n To 1 Step -1
            If Asc(Mid(str, i, 1)) >= 48 And Asc(Mid(str, i, 1)) < 58 Then
                If iEnd = -1 Then iEnd = i
            Else
                If Not (iEnd = -1) Then
                    iStart = i + 1
                    Exit For
                End If
            End If
        Next i
        iSpace = InStr(str, " ")
        If iSpace > 0 And iSpace < iStart Then
            GetStringNumber = ""
        ElseIf iEnd = -1 Then
            GetStringNumber = ""
        Else
            GetStringNumber = Mid(str, iStart, iEnd - iStart + 1)
        End If
    End Function
    ''' <summary>
    ''' Three decimals after Val: '2.5' gives '2.500', and text that does not start with a number
    ''' gives '0.000'.
    ''' </summary>
    Public Function fn(ByRef d As Object) As String
        fn = VB6.Format(Val(d), "0.000")
    End Function
    ''' <summary>
    ''' Right-aligns n in l columns with d decimals. Positive l pads with zeros and negative l with
    ''' spaces; with decimals the padding is always spaces. A negative number gives up one column to
    ''' the sign, which is put in front after the cut: -5 with l=4 and d=0 gives '-005'. l=0 with
    ''' decimals trims the padding. l is ByRef and is changed in the caller's variable.
    ''' </summary>
    Public Function dfn(ByVal n As Object, ByRef l As Short, ByRef d As Short) As String
        Dim strPad As String
        Dim bNeg As Boolean
        strPad = "0"
        bNeg = False
        If l = 0 And d = 0 Then
            dfn = VB6.Format(n, "0")
        Else
            If l < 0 Then
                l = -l
                strPad = " "
            End If
            If n < 0 Then
                l = l - 1
                bNeg = True
                n = n * -1
            End If
            If d = 0 Then
                dfn = New String(strPad, 12) & VB6.Format(n, "0")
            Else
                dfn = "               " & FormatNumber(n, d, TriState.False, TriState.False, TriState.False)
            End If
            If l > 0 Then
                dfn = Right(dfn, l)
            Else
                dfn = Trim(dfn)
            End If
            If bNeg Then dfn = "-" & dfn
        End If
    End Function
    ''' <summary>
    ''' Positive l pads on the right or cuts to l characters. Negative l right-aligns in -l columns,
    ''' keeping the rightmost characters when the text is too long, and flips the caller's l because
    ''' it is ByRef.
    ''' </summary>
    Public Function fixedstr(ByVal str As String, ByRef l As Short) As String
        If l > 0 Then
            fixedstr = Mid(str & Space(l), 1, l)
        ElseIf l < 0 Then
            l = l * -1
            fixedstr = Right(Space(l) & str, l)
        Else
            fixedstr = str
        End If
    End Function
    ''' <summary>
    ''' Sets the flag, then End stops the program immediately.
    ''' </summary>
    Public Sub PB_AppExit()
        On Error Resume Next
        bAppFinishing = True
        End
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Percent of the file already passed, from the 1-based Seek position: position 51 of a
    ''' 200-byte file gives (51-1)/200*100 = 25. An empty file makes LOF zero and CInt raises an
    ''' error.
    ''' </summary>
    Public Function filepercent(ByRef h As Short) As Integer
        Dim dPercent As Double
        dPercent = (Seek(h) - 1) / LOF(h) * 100
        filepercent = CInt(dPercent)
    End Function
    ''' <summary>
    ''' Builds a number from a folder's creation time, as two-digit seconds followed by two-digit
    ''' minutes: a folder created at 10:07:42 gives 4207. The folder is the program's folder, a
    ''' fixed folder when that path contains a particular text, or a subfolder of the Windows folder
    ''' when iRedirect is nonzero. Any failure returns a fixed fallback number.
    ''' </summary>
    Public Function GetComputerID(Optional ByRef iRedirect As Short = 0) As Integer
        Dim fso As Object
        Dim fld As Object
        Dim dtCreated As Date
        Dim strFolder As String
        On Error GoTo eh
        If iRedirect = 0 Then
            strFolder = My.Application.Info.DirectoryPath
            If PBInStr(My.Application.Info.DirectoryPath, "\1vb") > 0 Then strFolder = "e:\1vb\fmx"
        Else
            strFolder = My.Application.Info.DirectoryPath
            strFolder = mtGetWindowsDir() & "\gs"
        End If
        fso = CreateObject("Scripting.FileSystemObject")
        fld = fso.GetFolder(strFolder)
        dtCreated = fld.DateCreated
        GetComputerID = CInt(VB6.Format(Second(dtCreated), "00") & VB6.Format(Minute(dtCreated), "00"))
        Exit Function
eh:
        GetComputerID = 9346
    End Function
    ''' <summary>
    ''' Opens the document with its associated program through the 'Open' verb, quoting the name
    ''' unless it already starts with a quote so paths with spaces survive. The desktop window is
    ''' the owner and C:\ the working folder. The result is ShellExecute's value, which is greater
    ''' than 32 on success.
    ''' </summary>
    Public Function StartDoc(ByVal DocName As String) As Integer
        Dim Scr_hDC As Integer
        If Mid(DocName, 1, 1) <> """" Then DocName = """" & DocName & """"
        Scr_hDC = GetDesktopWindow()
        StartDoc = ShellExecute(Scr_hDC, "Open", DocName, "", "C:\", SW_SHOWNORMAL)
    End Function
    ''' <summary>
    ''' Same call with the 'Print' verb, except that the name is not quoted.
    ''' </summary>
    Public Function PrintDoc(ByRef DocName As String) As Integer
        Dim Scr_hDC As Integer
        Scr_hDC = GetDesktopWindow()
        PrintDoc = ShellExecute(Scr_hDC, "Print", DocName, "", "C:\", SW_SHOWNORMAL)
    End Function
    ''' <summary>
    ''' Ties return v2; the Double comes back boxed as Object.
    ''' </summary>
    Public Function min(ByRef v1 As Double, ByRef v2 As Double) As Object
        If v1 < v2 Then
            min = v1
        Else
            min = v2
        End If
    End Function
    Public Function max(ByRef v1 As Double, ByRef v2 As Double) As Object
        If v1 > v2 Then
            max = v1
        Else
            max = v2
        End If
    End Function
    ''' <summary>
    ''' True for codes with no digits, or with a '#' anywhere: 'TREE' and 'P#1' are true, 'P1' is
    ''' false.
    ''' </summary>
    Public Function isPointCode(ByVal code As String) As Boolean
        isPointCode = True
        If AnyDigits(code) Then isPointCode = False
        If InStr(code, "#") > 0 Then isPointCode = True
    End Function
    ''' <summary>
    ''' Counts what Dir lists for strWild with attribute p. With FileAttribute.Directory, Dir also
    ''' lists ordinary files and the '.' and '..' entries, so each name is checked with GetAttr and
    ''' only real subfolders count. Any error, such as a missing folder, gives 0.
    ''' </summary>
    Public Function GetFileCount(ByRef strWild As String, Optional ByRef p As FileAttribute = FileAttribute.Normal) As Short
        Dim strName As String
        GetFileCount = 0
        On Error GoTo eh
        strName = Dir(strWild, p)
        Do While strName <> ""
            If p = FileAttribute.Directory Then
                If (strName <> "." And strName <> "..") And (GetAttr(directorynameonly(strWild) & "\" & strName) And FileAttribute.Directory) Then
                    GetFileCount = GetFileCount + 1
                End If
            Else
                GetFileCount = GetFileCount + 1
            End If
            strName = Dir()
        Loop
        Exit Function
eh:
        GetFileCount = 0
    End Function
    ''' <summary>
    ''' Names of the subfolders, each followed by a comma, for example 'a,b,', or '' when there are
    ''' none. ef(i) then reads entries 0 to count-1, and the number of commas is the count.
    ''' </summary>
    Public Function GetFolderList(ByRef strMainFolder As String) As String
        Dim strName As String
        strName = Dir(strMainFolder & "\*.*", FileAttribute.Directory)
        GetFolderList = ""
        Do While strName <> ""
            If (strName <> "." And strName <> "..") And (GetAttr(strMainFolder & "\" & strName) And FileAttribute.Directory) Then GetFolderList = GetFolderList & strName & ","
            strName = Dir()
        Loop
    End Function
    ''' <summary>
    ''' Each search restarts one past the previous match start, so overlapping matches of a
    ''' multi-character sChar all count: 'aaa' contains 'aa' twice.
    ''' </summary>
    Public Function GetCharCount(ByRef str As String, ByRef sChar As String) As Short
        Dim pos As Integer
        GetCharCount = 0
        pos = 0
        pos = InStr(pos + 1, str, sChar)
        Do While pos > 0
            GetCharCount = GetCharCount + 1
            pos = InStr(pos + 1, str, sChar)
        Loop
    End Function
    ''' <summary>
    ''' Pads with spaces or cuts, so the result is exactly l characters.
    ''' </summary>
    Public Function fl(ByRef str As String, ByRef l As Short) As String
        fl = Left(str & Space(l), l)
    End Function
    ''' <summary>
    ''' Case-insensitive InStr, made by upper-casing both strings; returns the 1-based position or
    ''' 0.
    ''' </summary>
    Public Function PBInStr(ByVal str1 As String, ByVal str2 As String) As Short
        PBInStr = InStr(UCase(str1), UCase(str2))
    End Function
    ''' <summary>
    ''' Maps GetVersionExA's platform and version numbers to a name: platform 1 with minor version 0
    ''' or 10, and platform 2 with major version 3, 4 or 5. Any other platform gives 'Failed', and
    ''' an unlisted version on a listed platform returns no text.
    ''' </summary>
    Public Function getVersion() As String
        Dim osinfo As OSVERSIONINFO
        Dim retvalue As Short
        osinfo.dwOSVersionInfoSize = 148
        osinfo.szCSDVersion = Space(128)
        retvalue = GetVersionExA(osinfo)
        Select Case osinfo.dwPlatformid
            Case 1
                If osinfo.dwMinorVersion = 0 Then
                    getVersion = "95"
                ElseIf osinfo.dwMinorVersion = 10 Then
                    getVersion = "98"
                End If
            Case 2
                If osinfo.dwMajorVersion = 3 Then
                    getVersion = "NT 3.51"
                ElseIf osinfo.dwMajorVersion = 4 Then
                    getVersion = "NT 4.0"
                ElseIf osinfo.dwMajorVersion = 5 Then
                    getVersion = "2000"
                End If
            Case Else
                getVersion = "Failed"
        End Select
    End Function
    ''' <summary>
    ''' One Static start time is shared by all callers: 1 starts it, 0 shows the elapsed seconds in
    ''' a message, and -1 returns them. Timer counts from midnight, so a span that crosses midnight
    ''' comes out negative.
    ''' </summary>
    Public Function stopwatch(ByRef iStart As Short) As Single
        Static sStart As Single
        If iStart = 1 Then sStart = VB.Timer
        If iStart = 0 Then MsgBox("Stopwatch " & VB.Timer - sStart)
        If iStart = -1 Then stopwatch = VB.Timer - sStart
    End Function
    ''' <summary>
    ''' Returns myFile when neither it nor its .BAK twin exists with content. Otherwise it tries
    ''' name(1).ext, name(2).ext and so on until neither that name nor its .BAK exists. The name is
    ''' first cut at its first '(', so with 'plan(1).dxf' taken the result is 'plan(2).dxf' rather
    ''' than 'plan(1)(1).dxf'.
    ''' </summary>
    Public Function MkUnique(ByRef myFile As String) As String
        Dim strExt As String, strBak As String, strDir As String, strName As String
        Dim i As Short
        Dim j As Short
        If PBfileexist(myFile) <= 0 And PBfileexist(INIutils.ExtensionChange(myFile, "BAK")) <= 0 Then
            MkUnique = myFile
        Else
            strExt = extensiononly(myFile)
            strDir = directorynameonly(myFile)
            strName = jfn(myFile)
            j = InStr(strName, "(")
            If j > 0 Then strName = Mid(strName, 1, j - 1)
            Do
                i = i + 1
                MkUnique = strDir & "\" & strName & "(" & i & ")." & strExt
                strBak = strDir & "\" & strName & "(" & i & ").BAK"
            Loop While PBfileexist(MkUnique) > 0 Or PBfileexist(strBak) > 0
        End If
    End Function
    ''' <summary>
    ''' Same numbered search, but without the .BAK check and without cutting at '('.
    ''' </summary>
    Public Function MkUnique2(ByRef myFile As String) As String
        Dim strExt As String
        Dim i As Short
        If Not (PBfileexist(myFile) > 0) Then
            MkUnique2 = myFile
        Else
            strExt = extensiononly(myFile)
            Do
                i = i + 1
                MkUnique2 = INIutils.ExtensionChange(myFile, "") & "(" & i & ")." & strExt
            Loop While PBfileexist(MkUnique2) > 0
        End If
    End Function
    ''' <summary>
    ''' Places frm so that its centre sits on frmMain's centre. The twip conversions go out and back
    ''' to pixels, so the arithmetic equals halving the widths and heights in pixels.
    ''' </summary>
    Public Sub CentreForm(ByRef frm As System.Windows.Forms.Form, ByRef frmMain As System.Windows.Forms.Form)
        frm.Left = VB6.TwipsToPixelsX(VB6.PixelsToTwipsX(frmMain.Left) + VB6.PixelsToTwipsX(frmMain.Width) / 2 - VB6.PixelsToTwipsX(frm.Width) / 2)
        frm.Top = VB6.TwipsToPixelsY(VB6.PixelsToTwipsY(frmMain.Top) + VB6.PixelsToTwipsY(frmMain.Height) / 2 - VB6.PixelsToTwipsY(frm.Height) / 2)
    End Sub
    ''' <summary>
    ''' Projects p onto the direction from p1 to p2. The return value is the distance along that
    ''' bearing from p1, negative behind it, and Offset is the perpendicular distance, positive to
    ''' the right of travel. With p1 (0,0), p2 (0,10) and p (2,3), the bearing is 0, the chainage 3
    ''' and the offset 2.
    ''' </summary>
    Public Function ChainBetweenPoints(ByRef p As pt2d, ByRef p1 As pt2d, ByRef p2 As pt2d, ByRef Offset As Double) As Double
        Dim dx As Double, dy As Double
        Dim cosB As Double, brg As Double, sinB As Double
        dx = p.x - p1.x
        dy = p.y - p1.y
        brg = Bearing(p1.x, p1.y, p2.x, p2.y)
        sinB = Math.Sin(brg)
        cosB = Math.Cos(brg)
        ChainBetweenPoints = dx * sinB + dy * cosB
        Offset = dx * cosB - dy * sinB
    End Function
    ''' <summary>
    ''' Reverse of ChainBetweenPoints: steps ch along radBrg, then off along radBrg + pi/2, which is
    ''' to the right. The second call reads and writes the same fields, which works because
    ''' BrgDistCalc2d reads each input before writing it.
    ''' </summary>
    Public Function ChainageCalc(ByRef p As pt2d, ByRef radBrg As Double, ByRef ch As Double, ByRef off As Double) As pt2d
        BrgDistCalc2d(p.x, p.y, radBrg, ch, ChainageCalc.x, ChainageCalc.y)
        BrgDistCalc2d(ChainageCalc.x, ChainageCalc.y, radBrg + pi / 2, off, ChainageCalc.x, ChainageCalc.y)
    End Function
    ''' <summary>
    ''' Uses the bearing from p to p2 and grades z linearly along it: with p.z 10, p2.z 20, the
    ''' points 100 apart and ch 25, z is 12.5. When p and p2 share x and y, z is left at 0.
    ''' </summary>
    Public Function ChainageCalc3D(ByRef p As pt3d, ByRef p2 As pt3d, ByRef ch As Double, ByRef off As Double) As pt3d
        Dim brg As Double, d As Double
        brg = Bearing(p.x, p.y, p2.x, p2.y)
        d = dist(p.x, p.y, p2.x, p2.y)
        BrgDistCalc2d(p.x, p.y, brg, ch, ChainageCalc3D.x, ChainageCalc3D.y)
        BrgDistCalc2d(ChainageCalc3D.x, ChainageCalc3D.y, brg + pi / 2, off, ChainageCalc3D.x, ChainageCalc3D.y)
        If Not (d = 0) Then ChainageCalc3D.z = p.z + (p2.z - p.z) / d * ch
    End Function
    ''' <summary>
    ''' Walks the polyline p(0) to p(pc-1), adding segment lengths until the total reaches chn, then
    ''' places the point on that segment at chn minus the length before it, with offset off, and
    ''' returns the segment bearing. For (0,0)-(10,0)-(10,10) and chn 15, the first total of 10 is
    ''' short and the second reaches 20, so the point is 5 along the second segment, at (10,5).
    ''' Returns False when chn lies past the end or pc is below 2.
    ''' </summary>
    Public Function FullChainageCalc(ByRef p() As pt3d, ByRef pc As Short, ByRef chn As Double, ByRef off As Double, ByRef pt As pt3d, ByRef brg As Double) As Boolean
        Dim dTotal As Double
        Dim dPrev As Double
        Dim i As Short
        dTotal = 0
        FullChainageCalc = False
        i = -1
        Do
            i = i + 1
            If Not (i < pc - 1) Then Exit Function
            dPrev = dTotal
            dTotal = dTotal + dist(p(i).x, p(i).y, p(i + 1).x, p(i + 1).y)
        Loop While dTotal < chn
        brg = Bearing(p(i).x, p(i).y, p(i + 1).x, p(i + 1).y)
        pt = ChainageCalc3D(p(i), p(i + 1), chn - dPrev, off)
        FullChainageCalc = True
    End Function
    ''' <summary>
    ''' Finds where pt lies along the polyline. A segment's projection counts only when 0 &lt;=
    ''' chainage &lt; segment length, and among those the smallest absolute offset wins, with its
    ''' running chainage, offset and bearing returned. 9999.9 is the "none yet" mark, so a point is
    ''' matched only when its offset is below 9999. The last vertex itself is never matched, because
    ''' each segment's end is excluded. On False, chn and off hold the last segment's projection.
    ''' </summary>
    Public Function FullFindChainageCalc(ByRef p() As pt3d, ByRef pc As Short, ByRef pt As pt3d, ByRef chn As Double, ByRef off As Double, ByRef brg As Double) As Boolean
        Dim i As Short
        Dim dTotal As Double
        Dim bestOff As Double = 9999.9
        Dim bestChn As Double, segLen As Double
        FullFindChainageCalc = False
        dTotal = 0
        For i = 0 To pc - 2
            chn = ChainBetweenPoints(to2d(pt), to2d(p(i)), to2d(p(i + 1)), off)
            segLen = dist(p(i).x, p(i).y, p(i + 1).x, p(i + 1).y)
            If chn >= 0 And chn < segLen Then
                If Math.Abs(off) < Math.Abs(bestOff) Then
                    bestChn = dTotal + chn
                    bestOff = off
                    brg = Bearing(p(i).x, p(i).y, p(i + 1).x, p(i + 1).y)
                End If
            End If
            dTotal = dTotal + segLen
        Next i
        If bestOff < 9999 Then
            FullFindChainageCalc = True
            chn = bestChn
            off = bestOff
        End If
    End Function
    Public Function to2d(ByRef p As pt3d) As pt2d
        to2d.x = p.x
        to2d.y = p.y
    End Function
    Public Function to3d(ByRef p As pt2d) As pt3d
        to3d.x = p.x
        to3d.y = p.y
        to3d.z = 0
    End Function
    ''' <summary>
    ''' Keeps the path up to its second backslash, then '..', then the part from the last backslash:
    ''' 'C:\a\b\c\f.txt' gives 'C:\a\..\f.txt'. A path with fewer than two backslashes comes back
    ''' unchanged.
    ''' </summary>
    Public Function PathAbrev(ByRef strPath As String) As String
        Dim i As Short, j As Short
        i = InStr(strPath, "\")
        i = InStr(i + 1, strPath, "\")
        j = InStrRev(strPath, "\")
        If i = 0 Or i > j Then
            PathAbrev = strPath
        Else
            PathAbrev = Mid(strPath, 1, i) & ".." & Mid(strPath, j)
        End If
    End Function
    ''' <summary>
    ''' Tries drives C: to Z: in turn (character codes 67 to 90), creating \temp and \temp\fm and
    ''' writing a marker file there. The first drive where the marker can be written is used; if
    ''' none works, the Z: path is still returned.
    ''' </summary>
    Public Function FindATempFolder() As String
        Dim strFolder As String
        Dim strFile As String
        Dim h As Short
        Dim i As Short
        For i = 67 To 90
            strFolder = Chr(i) & ":\temp"
            PBmkdir(strFolder)
            strFolder = Chr(i) & ":\temp\fm"
            PBmkdir(strFolder)
            strFile = strFolder & "\fm.mrk"
            h = PBOpen(strFile, pbTRUNC, False)
            If h > 0 Then
                FileClose(h)
                Exit For
            End If
        Next i
        FindATempFolder = strFolder
    End Function
    ''' <summary>
    ''' Starts strApp with Shell, waits 1 second (11 with bLongPause), then activates the process
    ''' once a second. The loop condition never holds, so the loop ends only when AppActivate raises
    ''' an error because it cannot find the process, which jumps to AppClosed. A failure to start
    ''' shows a message instead.
    ''' </summary>
    Public Function ShellAndWait(ByRef strApp As String, ByRef winstyle As VB.AppWinStyle, Optional ByRef bLongPause As Boolean = False) As Object
        Dim Process As Integer
        Dim PauseTime As Single
        On Error GoTo eh
        Process = Shell(strApp, winstyle)
        PauseTime = 1 : PauseForSecs(PauseTime)
        If bLongPause Then
            PauseTime = 10 : PauseForSecs(PauseTime)
        End If
        On Error GoTo AppClosed
        Do
            AppActivate(Process)
            PauseTime = 1 : PauseForSecs(PauseTime)
        Loop Until True = 1
AppClosed:
        Exit Function
eh:
        MsgBox("Application Missing:" & vbCrLf & strApp)
    End Function

    ''' <summary>
    ''' Shifts each character up by the digit at the same position in Seed, undoing EncodePassword's
    ''' downward shift. A lone '*' stands for a single space, matching what EncodePassword writes.
    ''' </summary>
    Public Function DecodePassword(ByRef strGarble As String) As String
        Dim i As Short
        If strGarble = "*" Then ' possibility that truncated display string
            DecodePassword = " "
            Exit Function
        End If
        DecodePassword = ""
        For i = 1 To Len(strGarble)
            DecodePassword = DecodePassword & Chr(Asc(Mid(strGarble, i, 1)) + Val(Mid(Seed, i, 1)))
        Next
    End Function
    ''' <summary>
    ''' Shifts each character down by the digit at the same position in Seed; a single space is
    ''' stored as '*'.
    ''' </summary>
    Public Function EncodePassword(ByRef strStraight As String) As String
        Dim i As Short
        If strStraight = " " Then ' save 7 of our 8 bytes
            EncodePassword = "*"
            Exit Function
        End If
        EncodePassword = ""
        For i = 1 To Len(strStraight)
            EncodePassword = EncodePassword & Chr(Asc(Mid(strStraight, i, 1)) - Val(Mid(Seed, i, 1)))
        Next
    End Function
    ''' <summary>
    ''' A value from the registry: hive &amp;H80000001 is the current user, &amp;H80000002 the machine; ""
    ''' when the key or the value is absent.
    ''' </summary>
    Public Function ReadRegistry(ByVal hive As Integer, ByVal strValueName As String, ByVal strKeyPath As String) As String
        ' Any hive value other than the machine one reads from the current user.
        Dim rkHive As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser
        If hive = &H80000002 Then rkHive = Microsoft.Win32.Registry.LocalMachine
        Dim rk As Microsoft.Win32.RegistryKey = rkHive.OpenSubKey(strKeyPath)
        ReadRegistry = ""
        ' CStr turns a numeric or other non-string value into text; the default covers a missing
        ' value name.
        If Not rk Is Nothing Then ReadRegistry = CStr(rk.GetValue(strValueName, ""))
    End Function
    ''' <summary>
    ''' Starts the program with the arguments and, unless bAsync, waits for it to end; returns its process.
    ''' </summary>
    Public Function StartNewApp(ByVal strExe As String, ByVal strArgs As String, ByVal bShowWindow As Boolean, ByVal bMaximised As Boolean, ByVal bAsync As Boolean) As Process
        ' With UseShellExecute False the file is started directly as a program, so strExe cannot
        ' be a document. When both flags set a window style, Maximized wins because it is assigned
        ' last. Waiting blocks the calling thread until the process exits.
        Dim psi As New ProcessStartInfo(strExe, strArgs)
        psi.UseShellExecute = False
        If Not bShowWindow Then psi.WindowStyle = ProcessWindowStyle.Hidden
        If bMaximised Then psi.WindowStyle = ProcessWindowStyle.Maximized
        Dim p As Process = Process.Start(psi)
        If Not bAsync Then p.WaitForExit()
        Return p
    End Function
    ''' <summary>
    ''' Joins the arguments as quoted items separated by commas: 1 and "a" give "1","a". Each item
    ''' is added with a leading comma, and the first comma is dropped at the end. With no arguments,
    ''' Right receives a negative length, which the handler turns into error 1.
    ''' </summary>
    Public Function CommaList(ParamArray args() As Object) As String
        Dim arg As Object
        On Error GoTo eh
        For Each arg In args
            CommaList = CommaList & ",""" & arg & """"
        Next arg
        CommaList = Right(CommaList, Len(CommaList) - 1)
        Exit Function
eh:
        Err.Raise(1)
    End Function
    Private Sub ReadFileEG()
        Dim hInFile As Short
        Dim InputLine As String
        Dim strFile As String
        hInFile = PBOpen(strFile, pbRDONLY)
        If hInFile = -1 Then Exit Sub

        Do
            InputLine = LineInput(hInFile)
        Loop Until EOF(hInFile)
        FileClose(hInFile)
    End Sub
    Public Sub ShellAndWait2(ByRef cmdline As String)
        Dim lRetval As Integer
        Dim pi_Process_Info As PROCESS_INFORMATION
        Dim si_Startup_Info As STARTUPINFO
        With si_Startup_Info
            .cb = Len(si_Startup_Info)
        End With
        lRetval = WaitForSingleObject(pi_Process_Info.hProcess, INFINITE)
        lRetval = CloseHandle(pi_Process_Info.hProcess)
    End Sub
    ''' <summary>
    ''' Gets the process id that owns hwnd, opens that process with full access, ends it at once
    ''' with exit code 0, and closes the handle. The process runs none of its own cleanup.
    ''' </summary>
    Public Sub KillApp(ByRef hwnd As Integer)
        Dim appID As Integer
        Dim i As Integer
        i = GetWindowThreadProcessId(hwnd, appID)
        Dim ProcId As Integer = OpenProcess(PROCESS_ALL_ACCESS, 0, appID)
        i = TerminateProcess(ProcId, 0)
        i = CloseHandle(ProcId)
    End Sub
    ''' <summary>
    ''' Case-insensitive match of strString against a comma list of patterns. A pattern with no '*'
    ''' must be equal; a leading '*' means "ends with", a trailing '*' "starts with", and both mean
    ''' "contains". Empty patterns are skipped, and any match sets the result: 'plan.DXF' matches
    ''' '*.dxf,*.dwg'. The return type is String, so the result is the text form of the Boolean.
    ''' </summary>
    Function WildMatch(ByVal strString As String, ByVal strMultiPattern As String) As String
        Dim i As Short
        Dim strSinglePattern As String
        Dim bStartsWildcard As Short
        Dim bEndsWildcard As Short
        Dim j As Short
        Dim nSinglePatterns As Short
        nSinglePatterns = GetCharCount(strMultiPattern, ",")

        strString = UCase(strString)
        strMultiPattern = UCase(strMultiPattern)
        WildMatch = False
        For i = 0 To nSinglePatterns

            strSinglePattern = ef(i, strMultiPattern)
            bStartsWildcard = 0 : bEndsWildcard = 0
            If strSinglePattern = "" Then GoTo EndLoop
            If Mid(strSinglePattern, 1, 1) = "*" Then bStartsWildcard = 1 : strSinglePattern = Mid(strSinglePattern, 2)
            If Mid(strSinglePattern, Len(strSinglePattern), 1) = "*" Then bEndsWildcard = 1 : strSinglePattern = Mid(strSinglePattern, 1, Len(strSinglePattern) - 1)
            If bStartsWildcard = 0 And bEndsWildcard = 0 Then
                If strString = strSinglePattern Then WildMatch = True
            ElseIf bStartsWildcard = 1 And bEndsWildcard = 0 Then
                j = InStrRev(strString, strSinglePattern)
                If j + Len(strSinglePattern) - 1 = Len(strString) Then WildMatch = True
            ElseIf bStartsWildcard = 0 And bEndsWildcard = 1 Then
                If InStr(strString, strSinglePattern) = 1 Then WildMatch = True
            ElseIf bEndsWildcard = 1 And bEndsWildcard = 1 Then
                If InStr(strString, strSinglePattern) > 0 Then WildMatch = True
            End If

EndLoop:
        Next i
    End Function
    ''' <summary>
    ''' True when a managed debugger is attached to the process.
    ''' </summary>
    Public Function InDbg() As Boolean
        On Error Resume Next
        InDbg = Debugger.IsAttached
        On Error GoTo 0
    End Function
    Public Function mk3dpt(ByRef x As Double, ByRef y As Double, ByRef z As Double) As pt3d
        mk3dpt.x = x
        mk3dpt.y = y
        mk3dpt.z = z
    End Function
    Public Function mk2dpt(ByRef x As Double, ByRef y As Double) As pt2d
        mk2dpt.x = x
        mk2dpt.y = y
    End Function
    ''' <summary>
    ''' Grows the box ll..ur to take in pt. Call first with bReset, which writes -1 as the "unset"
    ''' mark. Any field holding -1 takes the next point's value, including a real coordinate of -1.
    ''' </summary>
    Public Sub AdjustExtents(ByRef pt As pt3d, ByRef ll As pt3d, ByRef ur As pt3d, Optional ByRef bReset As Boolean = False)
        If bReset = True Then
            ll.x = -1 : ll.y = -1 : ll.z = -1
            ur.x = -1 : ur.y = -1 : ur.z = -1
            Exit Sub
        End If
        If (pt.x < ll.x) Or ll.x = -1 Then ll.x = pt.x
        If (pt.x > ur.x) Or ur.x = -1 Then ur.x = pt.x
        If (pt.y < ll.y) Or ll.y = -1 Then ll.y = pt.y
        If (pt.y > ur.y) Or ur.y = -1 Then ur.y = pt.y
        If (pt.z < ll.z) Or ll.z = -1 Then ll.z = pt.z
        If (pt.z > ur.z) Or ur.z = -1 Then ur.z = pt.z
    End Sub
    ''' <summary>
    ''' Splits an RGB() colour value, red in the low byte, then green, then blue: &amp;HFF8040 gives
    ''' r = &amp;H40, g = &amp;H80, b = &amp;HFF.
    ''' </summary>
    Public Function GetRGB(ByRef RGBval As Integer, ByRef r As Integer, ByRef g As Integer, ByRef b As Integer) As Short
        r = (RGBval \ 1) And &HFF
        g = (RGBval \ &H100) And &HFF
        b = (RGBval \ &H10000) And &HFF
    End Function
    ''' <summary>
    ''' Writes three comma fields at three decimals through fn, so values are rounded to 0.001;
    ''' str2pt reads them back with nef.
    ''' </summary>
    Public Function pt2str(ByRef pt As pt3d) As String
        pt2str = PButils.fn(pt.x) & "," & PButils.fn(pt.y) & "," & PButils.fn(pt.z)
    End Function
    Public Function str2pt(ByRef str As String) As pt3d
        Dim nField As Short
        nField = 0
        str2pt.x = nef(nField, str)
        nField = 1
        str2pt.y = nef(nField, str)
        nField = 2
        str2pt.z = nef(nField, str)
    End Function
    ''' <summary>
    ''' SetLayeredWindowAttributes needs WS_EX_LAYERED on the window, so the style is ORed in first.
    ''' nTrans is the alpha, from 0 (invisible) to 255 (opaque). With LWA_ALPHA alone, the colour
    ''' key passed is ignored.
    ''' </summary>
    Public Sub SetTranslucent(ByRef ThehWnd As Integer, ByRef nTrans As Short)
        Dim i As Integer
        On Error GoTo eh
        i = GetWindowLong(ThehWnd, GWL_EXSTYLE)
        SetWindowLong(ThehWnd, GWL_EXSTYLE, i Or WS_EX_LAYERED)
        SetLayeredWindowAttributes(ThehWnd, RGB(255, 255, 0), nTrans, LWA_ALPHA)
        Exit Sub
eh:
        MsgBox(Err.Description & " Source : " & Err.Source)
    End Sub
    ''' <summary>
    ''' Values outside 1 to 12 return no text.
    ''' </summary>
    Public Function ShortMonthName(ByRef m As Short) As String
        Select Case m
            Case 1 : ShortMonthName = "JAN"
            Case 2 : ShortMonthName = "FEB"
            Case 3 : ShortMonthName = "MAR"
            Case 4 : ShortMonthName = "APR"
            Case 5 : ShortMonthName = "MAY"
            Case 6 : ShortMonthName = "JUN"
            Case 7 : ShortMonthName = "JUL"
            Case 8 : ShortMonthName = "AUG"
            Case 9 : ShortMonthName = "SEP"
            Case 10 : ShortMonthName = "OCT"
            Case 11 : ShortMonthName = "NOV"
            Case 12 : ShortMonthName = "DEC"
        End Select
    End Function
    ''' <summary>
    ''' Weekday and WeekdayName both take Monday as the first day, so the number from one gives the
    ''' right name in the other. The long date and short time follow the current culture.
    ''' </summary>
    Public Function VeryLongDate(ByRef strVal As String) As String
        VeryLongDate = (WeekdayName(Weekday(CDate(strVal), FirstDayOfWeek.Monday), False, FirstDayOfWeek.Monday))
        VeryLongDate = VeryLongDate & " " & FormatDateTime(CDate(strVal), DateFormat.LongDate)
        VeryLongDate = VeryLongDate & " " & FormatDateTime(CDate(strVal), DateFormat.ShortTime)
    End Function
    ''' <summary>
    ''' Two-digit day followed by the upper-case month, such as '05JAN'. CDate reads the text by the
    ''' current culture and raises an error on text it cannot read.
    ''' </summary>
    Public Function ShortDate(ByRef strVal As String) As Object
        Dim dtVal As Date
        Dim strDay As String, strMonth As String
        Dim m As Short
        dtVal = CDate(strVal)
        strDay = VB6.Format(Day(dtVal), "00")
        m = Month(dtVal)
        strMonth = ShortMonthName(m)
        ShortDate = strDay & strMonth
    End Function
    ''' <summary>
    ''' Same as ShortDate with the four-digit year appended; errors are passed over by Resume Next.
    ''' </summary>
    Public Function ShortDateYear(ByRef strVal As String) As Object
        On Error Resume Next
        Dim dtVal As Date
        Dim strYear As String, strDay As String, strMonth As String
        Dim m As Short
        dtVal = CDate(strVal)
        strDay = VB6.Format(Day(dtVal), "00")
        m = Month(dtVal)
        strMonth = ShortMonthName(m)
        strYear = Year(dtVal)
        ShortDateYear = strDay & strMonth & strYear
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' 24-hour hours and minutes, each as two digits.
    ''' </summary>
    Public Function ShortTime(ByRef strVal As String) As String
        Dim dtVal As Date
        dtVal = CDate(strVal)
        ShortTime = VB6.Format(Hour(dtVal), "00") & ":" & VB6.Format(Minute(dtVal), "00")
    End Function
    ''' <summary>
    ''' Always day/month/year with a zero-padded day and month, whatever the culture's own order.
    ''' </summary>
    Public Function StandardDate(ByRef strVal As String) As String
        On Error Resume Next
        Dim dtVal As Date
        dtVal = CDate(strVal)
        StandardDate = VB6.Format(Day(dtVal), "00") & "/" & VB6.Format(Month(dtVal), "00") & "/" & Year(dtVal)
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' The two-digit year is the year minus 2000, so only years 2000 to 2099 give two digits.
    ''' </summary>
    Public Function VeryShortDate(ByRef strVal As String) As String
        On Error Resume Next
        Dim dtVal As Date
        dtVal = CDate(strVal)
        VeryShortDate = VB6.Format(Day(dtVal), "00") & "/" & VB6.Format(Month(dtVal), "00") & "/" & VB6.Format(Year(dtVal) - 2000, "00")
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Integer power by repeated multiplication: p of 0 or less gives 1, and a result beyond the
    ''' Integer range raises an overflow error.
    ''' </summary>
    Public Function power(ByRef b As Integer, ByRef p As Integer) As Integer
        Dim i As Integer
        power = 1 : i = 1
        Do While i <= p
            power = power * b
            i = i + 1
        Loop
    End Function

    ''' <summary>
    ''' Builds a format such as '0.00' with dp zeros after the point; dp 0 gives '0', a whole
    ''' number.
    ''' </summary>
    Public Function WSFormat(ByRef Num As Object, ByRef dp As Short) As String
        Dim strFormat As String
        Dim i As Short
        For i = 1 To dp
            strFormat = strFormat & "0"
        Next i
        If Len(strFormat) > 0 Then strFormat = "." & strFormat
        strFormat = "0" & strFormat
        WSFormat = VB6.Format(Num, strFormat)
    End Function
    ''' <summary>
    ''' Rebuilds the 256-entry table from Seed on every call, one bit at a time: shift right one
    ''' bit, and XOR with Seed when the bit shifted out was 1. The bytes are then folded in starting
    ''' from Precondition: each step shifts the running value right eight bits and XORs in the table
    ''' entry chosen by its low byte XOR the input byte. No final inversion is applied; the value
    ''' after the last byte is returned.
    ''' </summary>
    Public Function ComputeCrc32(ByVal item As String, Optional ByVal Seed As Integer = -306674912, Optional ByVal Precondition As Integer = -1) As Integer
        ' Computes the CRC (Cycle Redundancy Checksum) of an vb String (32 bit CRC)
        ' CRC are used to check the integrity of the data, generally from the contents of files.
        ' If you make a change to your file (or whatever), you'll also change the CRC value as computed.
        ' If you then store this CRC with your file, you can later check the integrity of the file by
        ' computing the CRC again and comparing the result to the previously stored CRC value.
        ' 32 bit CRCs are nearly always used, and are famous as those used by PKzip (via the ZIP format).

        Dim i As Short
        Dim j As Short
        Dim crc32Table(255) As Integer
        Dim temp1 As Integer
        Dim temp2 As Integer
        Dim xcrc As Integer = 0
        On Error Resume Next

        '-- Computing crc32 lookup Table
        For i = 0 To 255
            xcrc = i
            For j = 7 To 0 Step -1
                ' Do not use "xcrc >> 1" since it propagates the most significant bit
                temp1 = (xcrc And &HFFFFFFFE) \ 2 ' right shift one bit
                ' Clearing bit 0 first makes \ 2 exact on a negative value, and clearing bit 31
                ' then removes the sign bit the division keeps. Together they give a logical
                ' shift: &HFFFFFFFE becomes &H7FFFFFFF.
                temp1 = temp1 And Not &H80000000

                temp2 = xcrc And &H1

                If (temp2 = 1) Then
                    xcrc = temp1 Xor Seed
                Else
                    xcrc = temp1
                End If
            Next
            crc32Table(i) = xcrc
        Next

        '-- Computing CRC32 for the item
        xcrc = Precondition
        Dim byteItem As Byte
        Dim n As Integer
        For n = 1 To Len(item)
            byteItem = CType(Asc(Mid(item, n, 1)), Byte)
            ' Do not use "unsigned right shift" since the inputs may be negative values
            temp1 = (xcrc And &HFFFFFF00) \ &H100 ' right shift 8 bits
            temp1 = temp1 And &HFFFFFF ' fix the leading zeros

            ' Low byte XOR the input byte is always 0 to 255, a valid table index.
            temp2 = (xcrc And &HFF) Xor byteItem
            xcrc = temp1 Xor crc32Table(temp2)
        Next
        ' we return a int as result of the CRC32
        '-- Returning crc32
        ComputeCrc32 = xcrc
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Appends two digits of hundredths of a second, taken from Timer formatted to two decimals, to
    ''' the date and time from Now.
    ''' </summary>
    Public Function MyMilliTime() As String
        MyMilliTime = VB6.Format(Now, "dd-MMM-yyyy HH:nn:ss") & "." & Right(VB6.Format(VB.Timer, "#0.00"), 2)
    End Function
    Public Function BestFitLine(ByRef pt1 As pt3d, ByRef pt2 As pt3d, ByRef PtList() As pt3d, ByRef reslist() As Single) As Boolean
        If UBound(PtList) = 2 Then
            pt1.x = PtList(1).x : pt1.y = PtList(1).y : pt1.z = PtList(1).z
            pt2.x = PtList(2).x : pt2.y = PtList(2).y : pt2.z = PtList(2).z
            BestFitLine = True
            Exit Function
        End If
        If UBound(PtList) < 3 Then
            BestFitLine = False
            Exit Function
        End If
    End Function
    ''' <summary>
    ''' Appends one 'function:description' line to Crash.log in the program folder. If the log
    ''' cannot be opened, PBOpen has already shown its message and nothing is written.
    ''' </summary>
    Public Sub CrashLog(ByRef strFunction As String, ByRef strDesc As String)
        Dim logfile As String
        Dim hLogFile As Short
        logfile = My.Application.Info.DirectoryPath & "\Crash.log"
        hLogFile = PBOpen(logfile, pbAPPEND)
        If hLogFile = -1 Then Exit Sub
        PrintLine(hLogFile, strFunction & ":" & strDesc)
        FileClose(hLogFile)
    End Sub
    ''' <summary>
    ''' Strips leading characters that appear in sTrim, in any mix. Each pass trims a run of each
    ''' sTrim character in turn, and passes repeat until one removes nothing: with sTrim ' 0', ' 0
    ''' 07' becomes '0 07', then ' 07', then '07', then '7'. If everything is trimmed, i ends one
    ''' past the end and the result is empty.
    ''' </summary>
    Public Function WSTrimLeft(ByRef sString As String, ByRef sTrim As String) As String
        Dim nLen As Integer
        Dim i As Short
        Dim j As Short
        Dim cTrim As Short
        WSTrimLeft = sString
        On Error GoTo 0
TrimAgain:
        nLen = Len(WSTrimLeft)
        For j = 1 To Len(sTrim)
            cTrim = Asc(Mid(sTrim, j))
            For i = 1 To Len(WSTrimLeft)
                If Asc(Mid(WSTrimLeft, i)) <> cTrim Then
                    Exit For
                End If
            Next i
            WSTrimLeft = Mid(WSTrimLeft, i)
        Next j
        If Len(WSTrimLeft) = 0 Then Exit Function
        If Len(WSTrimLeft) = nLen Then Exit Function
        GoTo TrimAgain
    End Function
    ''' <summary>
    ''' Cuts at the first Chr(0), where API buffers end their text.
    ''' </summary>
    Public Function StripNulls(ByRef item As String) As String
        Dim i As Short
        i = InStr(item, Chr(0))
        If i <> 0 Then
            StripNulls = Left(item, i - 1)
        Else
            StripNulls = item
        End If
    End Function
    ''' <summary>
    ''' First l characters; a negative l drops -l characters from the end, so 'abcdef' with -2 gives
    ''' 'abcd'. l is ByRef and is rewritten for negative values, and a length of 0 or less returns
    ''' nothing.
    ''' </summary>
    Public Function strcat(ByRef str As String, ByRef l As Short)
        If l < 0 Then l = Len(str) + l
        If l > 0 Then strcat = Mid(str, 1, l)
    End Function
    Public Function chkNull(ByRef s As Object) As String
        'ysCHKNUL  Convert a "DBNull" to an emtpy string, otherwise leave it afone.
        chkNull = ""
        If IsDBNull(s) Then Exit Function
        chkNull = CStr(s)
    End Function
    ''' <summary>
    ''' Matching names wrapped in commas at both ends, such as ',a.txt,b.txt,', or ',' when nothing
    ''' matches. A search for ',name,' then matches whole names only.
    ''' </summary>
    Public Function GetFilelist(ByRef strfolder As String, Optional ByRef strWild As String = "*.*") As String
        Dim strFileName As String
        strFileName = Dir(strfolder & "\" & strWild)
        GetFilelist = ","
        Do While strFileName <> ""
            GetFilelist = GetFilelist & strFileName & ","
            strFileName = Dir()
        Loop
    End Function
    ''' <summary>
    ''' The API writes the name and a terminating Chr(0) into the 255-character buffer, and the text
    ''' before the null is kept.
    ''' </summary>
    Public Function GetUserName() As String
        Dim strUser As New VB6.FixedLengthString(255)
        GetUserNameA(strUser.Value, 255)

        GetUserName = Left(strUser.Value, InStr(strUser.Value, Chr(0)) - 1)
    End Function
    ''' <summary>
    ''' Only ':', '\' and '/' are tested, so any name that does not point into a drive or folder
    ''' passes.
    ''' </summary>
    Public Function ValidFileName(ByRef strFile As String) As Boolean
        ValidFileName = True
        If InStr(strFile, ":") Then ValidFileName = False
        If InStr(strFile, "\") Then ValidFileName = False
        If InStr(strFile, "/") Then ValidFileName = False
    End Function
    ''' <summary>
    ''' Sets a grey background, or white for iVer 2. bResize sets the height to 15*260 = 3900 twips,
    ''' which is 260 pixels at 15 twips per pixel. A bitmap from the resources folder is shown
    ''' unscaled at the top left if it exists with content. A different fixed folder is used when
    ''' the program runs from a particular development path.
    ''' </summary>
    Public Sub SetupBackdrop(ByRef frm As System.Windows.Forms.Form, ByRef bResize As Boolean, Optional ByRef iVer As Short = 1)
        Dim s As String
        frm.BackColor = System.Drawing.ColorTranslator.FromOle(RGB(202, 202, 202))
        If iVer = 2 Then frm.BackColor = System.Drawing.ColorTranslator.FromOle(RGB(255, 255, 255))
        If bResize Then
            frm.Height = VB6.TwipsToPixelsY(15 * 260)
        End If
        Dim bmpname As String
        bmpname = "Backdrop.BMP"
        If iVer = 2 Then bmpname = "VALTAVIA.BMP"
        s = My.Application.Info.DirectoryPath & "\resources\" & bmpname
        If UCase(Mid(s, 1, 6)) = "E:\1VB" Then
            s = "d:\program files\FastMap WorkFlow\Resources\" & bmpname
        End If
        If PBfileexist(s) > 0 Then
            frm.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
            frm.BackgroundImage = Image.FromFile(s)
        End If
    End Sub
    ''' <summary>
    ''' Overwrites the file with one line and a line break; PBOpen shows its message if the file
    ''' cannot be opened.
    ''' </summary>
    Public Sub WriteSingleLineFile(ByRef strFile As String, ByRef strLine As String)
        Dim i As Short
        i = PBOpen(strFile, pbTRUNC)
        PrintLine(i, strLine)
        FileClose(i)
    End Sub
    ''' <summary>
    ''' An empty path is skipped quietly; otherwise one line is added at the end, and the file is
    ''' created if missing.
    ''' </summary>
    Public Sub AppendSingleLineFile(ByRef strFile As String, ByRef strLine As String)
        Dim i As Short
        If strFile = "" Then Exit Sub
        i = PBOpen(strFile, pbAPPEND)
        PrintLine(i, strLine)
        FileClose(i)
    End Sub
    ''' <summary>
    ''' Requires a length above zero first, which also keeps pbRDONLY from refusing an empty file. A
    ''' missing or empty file returns no text; otherwise the first line is returned.
    ''' </summary>
    Public Function ReadSingleLineFile(ByRef strFile As String) As String
        Dim i As Short
        If Not (PBfileexist(strFile) > 0) Then Exit Function
        i = PBOpen(strFile, pbRDONLY)
        ReadSingleLineFile = LineInput(i)
        FileClose(i)
    End Function
    ''' <summary>
    ''' Translates interface text through the language file, whose lines are 'source|||translation'.
    ''' The first line starting with str plus '|||' supplies the text after that marker. When no
    ''' line matches or the file cannot be read, 'str|||str' is appended, so the file gains an entry
    ''' to translate and str comes back unchanged.
    ''' </summary>
    Public Function gt(ByVal str As String) As String
        Dim h As Short
        Dim nLen As Short
        Dim str2 As String
        Dim bFound As Boolean
        bFound = False
        gt = str
        str = str & "|||"
        nLen = Len(str)
        h = PBOpen(gstrLangFile, pbRDONLY, False)
        ' pbRDONLY returns -1 for a missing or empty file, and the append at CREATEFILE then
        ' creates the file.
        If h = -1 Then GoTo CREATEFILE
        Do
            str2 = LineInput(h)
            If Mid(str2, 1, nLen) = str Then
                gt = Mid(str2, nLen + 1)
                bFound = True
            End If
        Loop Until EOF(h) Or bFound
        FileClose(h)
        If bFound Then Exit Function
CREATEFILE:
        h = PBOpen(gstrLangFile, pbAPPEND)
        PrintLine(h, str & gt)
        FileClose(h)
    End Function
    ''' <summary>
    ''' Reads one locale field of the system default locale into a 16-character buffer and keeps the
    ''' text before the first null; 'UNK' when the call returns 0.
    ''' </summary>
    Public Function GetLocaleSuffix() As String
        Dim Locale As Integer, lpLCData As String, i As Short
        GetLocaleSuffix = "UNK"
        Locale = GetSystemDefaultLCID
        lpLCData = Space(16)
        Dim iReturnValue As Integer
        iReturnValue = GetLocaleInfo(Locale, 90, lpLCData, Len(lpLCData))
        If iReturnValue Then
            GetLocaleSuffix = lpLCData
            i = InStr(GetLocaleSuffix, Chr(0))
            If i > 0 Then GetLocaleSuffix = Mid(GetLocaleSuffix, 1, i - 1)
        End If
    End Function
    ''' <summary>
    ''' Stores the language file for gt. Unless the file name contains '.GB', it then passes the
    ''' form caption and the text of direct child controls named Label*, lbl*, chk* or btn* through
    ''' gt. Controls inside containers are not reached.
    ''' </summary>
    Public Sub LanguageChange(ByRef f As System.Windows.Forms.Form, ByRef strLangFile As String)
        gstrLangFile = strLangFile
        If PBInStr(gstrLangFile, ".GB") > 0 Then Exit Sub
        Dim ctl As System.Windows.Forms.Control
        For Each ctl In f.Controls
            If Mid(ctl.Name, 1, 5) = "Label" Or Mid(ctl.Name, 1, 3) = "lbl" Then
                ctl.Text = gt(ctl.Text)
            End If
            If Mid(ctl.Name, 1, 3) = "chk" Then ctl.Text = gt(ctl.Text)
            If Mid(ctl.Name, 1, 3) = "btn" Then ctl.Text = gt(ctl.Text)
        Next
        f.Text = gt(f.Text)
    End Sub
    ''' <summary>
    ''' Strips trailing repeats of sChar but always keeps the first character: 'abc,,,' gives 'abc'
    ''' and ',,,' gives ','.
    ''' </summary>
    Public Function RemoveTrailing(ByRef sVal As String, ByRef sChar As String) As String
        Dim i As Short
        i = Len(sVal)
        If i = 0 Then RemoveTrailing = "" : Exit Function
        Do While Mid(sVal, i, 1) = sChar And i > 1
            i = i - 1
        Loop
        RemoveTrailing = Mid(sVal, 1, i)
    End Function

End Module
