' Keeps add-in state shared across the module (item lists, a result log, a log text box, a web
' client and a table of pending requests) and declares native Windows entry points for
' connectivity, window enumeration, GDI drawing, registry access, visual themes and path
' conversion. The two functions at the end turn a date's tick count into a pair of table entries.
' Each one cuts three-digit windows at fixed offsets from the end of the tick string, reduces them
' modulo a table length, and joins the chosen entries with a space.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace BatchUpdater4ActAddin
  Partial Public Module General
    Friend _retryCount As Integer
    Friend _selectedItems As ArrayList
    Friend _itemsToUpdate As ArrayList
    Friend _processedItems As ArrayList
    ''' <summary>
    ''' Only _resultLog is created at load. The other lists stay Nothing until they are assigned, so
    ''' touching one first throws NullReferenceException.
    ''' </summary>
    Friend _resultLog As ArrayList = New ArrayList()
    Private _statusText As String
    Private _connectionHandle As IntPtr
    Private _urlPattern As Regex = New Regex("")
    Private _cachedPath As String
    Friend LogBox As System.Windows.Forms.RichTextBox = New System.Windows.Forms.RichTextBox()
    Private _screenGraphics As System.Drawing.Graphics = Nothing
    ''' <summary>
    ''' Starts empty. Adding a key that is already present throws ArgumentException, so callers must
    ''' check or remove the key first.
    ''' </summary>
    Private _pendingRequests As Dictionary(Of String, System.Net.WebRequest) = New Dictionary(Of String, System.Net.WebRequest)()
    Private _retryAttempts As Integer
    Private _sizePattern As Regex = New Regex("", RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Singleline)
    ''' <summary>
    ''' WithEvents lets module procedures bind to this client with Handles clauses, and assigning a
    ''' new instance moves those handlers to it.
    ''' </summary>
    Friend WithEvents wc As System.Net.WebClient

    Private Declare Function InternetGetConnectedState Lib "wininet.dll" (ByRef dwFlags As Int32, ByVal dwReserved As Int32) As Boolean 'return True/False

    Private Declare Function InternetDial Lib "wininet.dll" (ByVal hwndParent As IntPtr, ByVal connectoid As String, ByVal dwFlags As Int32, ByRef lpdwConnection As Int32, ByVal dwReserved As Integer) As Integer

    Private Declare Function InternetHangUp Lib "wininet.dll" (ByVal connectionHandle As Integer, ByVal reserved As Integer) As Integer

    Private Declare Unicode Function GetCurrentThemeName Lib "uxtheme" (ByVal pThemeFileName As Text.StringBuilder, _
        ByVal dwMaxNameChars As Integer, ByVal pColorBuff As Text.StringBuilder, _
        ByVal dwMaxColorChars As Integer, _
        ByVal pSizeBuff As Text.StringBuilder, ByVal dwMaxSizeChars As Integer) As Integer

    ''' <summary>
    ''' This is the ANSI variant. The caller must pass a String already padded to cch characters,
    ''' because the function writes into that buffer.
    ''' </summary>
    Private Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hwnd As Integer, ByVal lpString As String, ByVal cch As Integer) As Integer
    Private Declare Function GetWindowTextLengthA Lib "user32" (ByVal hwnd As Integer) As Integer
    ''' <summary>
    ''' The EnumWindowsProc delegate passed here must stay referenced until the call returns, or the
    ''' garbage collector may reclaim it mid-enumeration.
    ''' </summary>
    Private Declare Function EnumWindows Lib "user32" (ByVal x As EnumWindowsProc, ByVal y As Integer) As Integer
    Private Declare Function EnumChildWindows Lib "user32" (ByVal hWndParent As IntPtr, ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As Long) As Long
    Private Declare Auto Function FindWindow Lib "user32" (ByVal lpClassName As String, ByVal lpWindowName As String) As Long
    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer

    Private Declare Function GetDiskFreeSpaceEx Lib "kernel32" Alias "GetDiskFreeSpaceExA" (ByVal lpRootPathName As String, ByRef lpNumberOfFreeBytesToCaller As Long, ByRef lpTotalNumberOfBytes As Long, ByRef lpTotalNumberOfFreeBytes As Long) As Long
    Private Declare Sub MouseEvent Lib "user32" Alias "mouse_event" (ByVal dwFlags As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal cButtons As Integer, ByVal dwExtraInfo As Integer)
    Private Declare Function GetKeyboardState Lib "user32" (ByVal pbKeyState As Byte()) As Long
    Private Declare Auto Function GetSystemMetrics Lib "user32.dll" (ByVal nIndex As Integer) As Integer
    ''' <summary>
    ''' These GDI handles are plain Integers. Every DC and bitmap created here has to be released
    ''' through DeleteObject and DeleteDC below, or it leaks.
    ''' </summary>
    Private Declare Function CreateDCA Lib "gdi32" (ByVal lpDriverName As String, ByVal lpDeviceName As String, ByVal lpOutput As String, ByVal lpInitData As String) As Integer
    Private Declare Function CreateCompatibleDC Lib "gdi32" (ByVal hDC As Integer) As Integer
    Private Declare Function CreateCompatibleBitmap Lib "gdi32" (ByVal hDC As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer) As Integer
    Private Declare Function SelectObject Lib "gdi32" (ByVal hDC As Integer, ByVal hObject As Integer) As Integer
    Private Declare Function BitBlt Lib "gdi32" (ByVal hDestDC As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As Integer, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal dwRop As Integer) As Integer
    Private Declare Function DeleteObject Lib "gdi32" (ByVal hObject As Integer) As Integer
    Private Declare Function DeleteDC Lib "gdi32" (ByVal hDC As Integer) As Integer

    ''' <summary>
    ''' RegCloseKey and RegOpenKeyA are declared twice with different parameter types. The compiler
    ''' picks the overload from the argument types at each call.
    ''' </summary>
    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Long) As Long
    Private Declare Function RegOpenKeyA Lib "advapi32.dll" (ByVal hKey As Long, ByVal lpSubKey As String, ByVal phkResult As Long) As Long
    Private Declare Function RegOpenKeyExA Lib "advapi32.dll" (ByVal hKey As IntPtr, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer

    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As IntPtr) As Integer

    Private Declare Function RegOpenKeyA Lib "advapi32.dll" (ByVal hKey As Integer, ByVal lpSubKey As String, ByRef phkResult As IntPtr) As Integer

    ''' <summary>
    ''' lpBufferSize is in/out. The caller passes the size of the unmanaged buffer it allocated, and
    ''' the function may rewrite it with the size it needs.
    ''' </summary>
    Private Declare Auto Function WNetGetUniversalName Lib "mpr.dll" (<MarshalAs(UnmanagedType.LPTStr)> ByVal lpLocalPath As String, ByVal dwInfoLevel As UniversalNameInfo, ByVal lpBuffer As IntPtr, ByRef lpBufferSize As Integer) As Integer

    ''' <summary>
    ''' The StringBuilder must have at least cchBuffer characters of capacity. If it is too small,
    ''' the return value is the length required instead of the length written.
    ''' </summary>
    Private Declare Unicode Function GetShortPathNameW Lib "kernel32.dll" (ByVal lpszLongPath As String, <MarshalAs(UnmanagedType.LPTStr)> _
ByVal lpszShortPath As Text.StringBuilder, _
<MarshalAs(UnmanagedType.U4)> ByVal cchBuffer As Integer) As Integer

    Private Declare Auto Function GetAsyncKeyState Lib "user32" (ByVal vKey As System.Windows.Forms.Keys) As Integer

    Private Declare Auto Function GetWindow Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal uCmd As GetWindowCommand) As IntPtr

    Private Declare Function DllGetVersion Lib "comctl32.dll" (ByRef p As DllVersionInfo) As Integer
    ''' <summary>
    ''' Each module handle from LoadLibraryA should be released with FreeLibrary once the address
    ''' from GetProcAddress is no longer used.
    ''' </summary>
    Private Declare Function LoadLibraryA Lib "kernel32.dll" (ByVal libname As String) As IntPtr
    Private Declare Function GetProcAddress Lib "kernel32.dll" (ByVal hModule As IntPtr, ByVal procName As String) As IntPtr
    Private Declare Function FreeLibrary Lib "kernel32.dll" (ByVal hModule As IntPtr) As Boolean
    Private Declare Function IsThemeActive Lib "uxtheme.dll" () As Boolean
    Private Declare Function IsAppThemed Lib "uxtheme.dll" () As Boolean
    Friend Declare Unicode Function SetWindowTheme Lib "uxtheme.dll" (ByVal hWnd As IntPtr, ByVal pszSubAppName As String, ByVal pszSubIdList As String) As Integer

    ''' <summary>
    ''' SetLastError makes the Win32 error code readable through Marshal.GetLastWin32Error. lpcbData
    ''' carries the buffer size in and the data size out.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="RegQueryValueEx", SetLastError:=True)> _
    Private Function RegQueryValueEx( _
 ByVal hKey As IntPtr, _
 ByVal lpValueName As String, _
 ByVal lpReserved As Integer, _
 ByRef lpType As Integer, _
 ByVal lpData() As Byte, _
 ByRef lpcbData As Integer) _
 As Integer
    End Function

    Private Declare Function GetCommandLineA Lib "kernel32" () As String
    Private Declare Function FindWindowA Lib "user32" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Private Declare Function GetLongPathName Lib "kernel32" Alias "GetLongPathNameA" (ByVal lpszShortPath As String, ByVal lpszLongPath As String, ByVal cchBuffer As Long) As Long

    ''' <summary>
    ''' Builds the pair from the UTC date alone, so every time on the same UTC day gives the same
    ''' result.
    ''' </summary>
    Friend Function FormatDateCode(ByVal sDate As Date) As String
        Dim ftv As String() = {"", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", ""}
        Dim ftu As String() = {"", "", "", "", "", "", "", "", "", "", "", "", ""}
        Dim utc = sDate.ToUniversalTime
        ' The round trip through ToShortDateString drops the time of day, leaving midnight as the
        ' base value. This depends on the current culture being able to parse its own short date.
        Dim baseDate = CDate(utc.ToShortDateString)
        Dim ticks = baseDate.Ticks

        Dim prevNumber As String = CStr(ticks)
        ' These take two overlapping three-digit windows one position apart. For a tick string
        ' such as 638123456789000000 (18 characters), the start positions are 6 and 5, giving 345
        ' and 234.
        Dim utcack = Val(Mid(prevNumber, Len(prevNumber) - 12, 3))
        Dim utcmck = Val(Mid(prevNumber, Len(prevNumber) - 13, 3))

        ' Mod keeps each index inside its table. Continuing the example, 345 Mod 13 = 7 and 234
        ' Mod 17 = 13.
        Return ftu(utcack Mod ftu.Length) & " " & ftv(utcmck Mod ftv.Length)
    End Function

    ''' <summary>
    ''' Works like FormatDateCode but includes the current UTC time of day, and passes each window
    ''' through EncodeValue before the table lookup.
    ''' </summary>
    Friend Function GenerateKey() As String
        Dim ftu As String() = {"", "", "", "", "", "", "", "", "", "", "", "", ""}
        Dim ftv As String() = {"", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", ""}
        Dim utc = Date.Now
        utc = utc.ToUniversalTime
        Dim uck = utc.ToShortDateString
        utc = Date.Now
        utc = utc.ToUniversalTime
        ' Formatting the time with H:m:s drops fractions of a second, so calls within the same
        ' second build the same base ticks.
        Dim baseDate = CDate(uck & " " & utc.ToString("H:m:s"))
        Dim prevNumber As String = CStr(baseDate.Ticks)
        Dim ticks = baseDate.Ticks
        ' These windows start one position further right than in FormatDateCode (Len-11 and
        ' Len-12), and CInt parses them as whole numbers.
        Dim utcack As Integer = CInt(Mid(ticks.ToString, Len(prevNumber) - 11, 3))
        ticks = baseDate.Ticks
        Dim utcmck As Integer = CInt(Mid(ticks.ToString, Len(prevNumber) - 12, 3))
        ' The outcome of this step depends only on what EncodeValue returns for the digit string.
        Dim ackCode As String = EncodeValue(Trim(Str(utcack)), False, False, False)
        Dim mckCode As String = EncodeValue(Trim(Str(utcmck)), False, False, False)
        ' When the encoded text is longer than eight characters, Mid starting at Len-8 keeps eight
        ' characters. For a 10-character code that is characters 2 to 9.
        If Len(ackCode) > 8 Then
            ackCode = Mid(ackCode, Len(ackCode) - 8, 8)
        End If
        If Len(mckCode) > 8 Then
            mckCode = Mid(mckCode, Len(mckCode) - 8, 8)
        End If
        ' Val reads only the leading numeric part of the text, and returns 0 when there is none,
        ' which then selects table entry 0.
        utcack = CInt(Val(ackCode))
        utcmck = CInt(Val(mckCode))

        Return ftu(utcack Mod ftu.Length) & " " & ftv(utcmck Mod ftv.Length)
    End Function
  End Module
End Namespace
