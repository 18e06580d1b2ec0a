' Gathers Win32 declarations for tuning Windows Forms list and tree views and for locating shell
' folders. GetSpecialFolderPath hands a Folder value to SHGetFolderPathA and trims the returned
' buffer. ListViewSetSpacing packs two sizes into one message argument and sends it to a
' ListView's window handle through SendMessage.
Imports System.Runtime.InteropServices

Module Module2API

    ''' <summary>
    ''' Message codes are offsets from the list-view base, e.g. LVM_SETEXTENDEDLISTVIEWSTYLE =
    ''' &amp;H1000 + 54 = &amp;H1036; the LVS_EX values are single bits, so they can be combined
    ''' with Or.
    ''' </summary>
    Public Const LVM_FIRST = &H1000
    Public Const LVM_GETEXTENDEDLISTVIEWSTYLE = LVM_FIRST + 55
    Public Const LVM_SETEXTENDEDLISTVIEWSTYLE = LVM_FIRST + 54
    Public Const LVS_EX_FULLROWSELECT = &H20
    Public Const LVS_EX_DOUBLEBUFFER = &H10000
    Public Const LVS_EX_BORDERSELECT = &H8000

    ''' <summary>
    ''' Tree-view messages count from their own base: TVM_SETEXTENDEDSTYLE = &amp;H1100 + 44 =
    ''' &amp;H112C.
    ''' </summary>
    Public Const TV_FIRST = &H1100
    'TreeView styles
    Public Const TVM_SETEXTENDEDSTYLE = TV_FIRST + 44
    Public Const TVM_GETEXTENDEDSTYLE = TV_FIRST + 45
    Public Const TVS_EX_FADEINOUTEXPANDOS = &H40
    Public Const TVS_EX_AUTOHSCROLL = &H20

    ''' <summary>
    ''' CharSet.Unicode marshals appName and partList as UTF-16 strings.
    ''' </summary>
    <DllImport("uxtheme.dll", EntryPoint:="SetWindowTheme", ExactSpelling:=True, CharSet:=CharSet.Unicode)> _
    Public Function SetWindowTheme(ByVal hWnd As IntPtr, ByVal appName As String, _
 ByVal partList As String) As Integer
    End Function


    ''' <summary>
    ''' SetLastError lets Marshal.GetLastWin32Error report the error code after the call.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage", SetLastError:=True)> _
    Public Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    Public Enum Folder As Integer
        CSIDL_DESKTOP = &H0
        CSIDL_INTERNET = &H1
        CSIDL_PROGRAMS = &H2
        CSIDL_CONTROLS = &H3
        CSIDL_PRINTERS = &H4
        CSIDL_PERSONAL = &H5
        CSIDL_FAVORITES = &H6
        CSIDL_STARTUP = &H7
        CSIDL_RECENT = &H8
        CSIDL_SENDTO = &H9
        CSIDL_BITBUCKET = &HA
        CSIDL_STARTMENU = &HB
        CSIDL_DESKTOPDIRECTORY = &H10
        CSIDL_DRIVES = &H11
        CSIDL_NETWORK = &H12
        CSIDL_NETHOOD = &H13
        CSIDL_FONTS = &H14
        CSIDL_TEMPLATES = &H15
        CSIDL_COMMON_STARTMENU = &H16
        CSIDL_COMMON_PROGRAMS = &H17
        CSIDL_COMMON_STARTUP = &H18
        CSIDL_COMMON_DESKTOPDIRECTORY = &H19
        CSIDL_APPDATA = &H1A
        CSIDL_PRINTHOOD = &H1B
        CSIDL_LOCAL_APPDATA = &H1C
        CSIDL_ALTSTARTUP = &H1D
        CSIDL_COMMON_ALTSTARTUP = &H1E
        CSIDL_COMMON_FAVORITES = &H1F
        CSIDL_INTERNET_CACHE = &H20
        CSIDL_COOKIES = &H21
        CSIDL_HISTORY = &H22
        CSIDL_COMMON_APPDATA = &H23
        CSIDL_WINDOWS = &H24
        CSIDL_SYSTEM = &H25
        CSIDL_PROGRAM_FILES = &H26
        CSIDL_MYPICTURES = &H27
        CSIDL_PROFILE = &H28
        CSIDL_SYSTEMX86 = &H29
        CSIDL_PROGRAM_FILESX86 = &H2A
        CSIDL_PROGRAM_FILES_COMMON = &H2B
        CSIDL_PROGRAM_FILES_COMMONX86 = &H2C
        CSIDL_COMMON_TEMPLATES = &H2D
        CSIDL_COMMON_DOCUMENTS = &H2E
        CSIDL_COMMON_ADMINTOOLS = &H2F
    End Enum

    Private Declare Function SHELL32_GetFolderPath Lib "shell32.dll" Alias _
    "SHGetFolderPathA" (ByVal hwndOwner As Integer, ByVal nFolder _
      As Integer, ByVal hToken As Integer, ByVal dwFlags As Integer, ByVal _
      lpszPath As String) As Integer

    Public Function GetSpecialFolderPath(ByVal aSpecialFolder As Folder) As String
        On Error Resume Next
        ' 260 characters is MAX_PATH; the ByVal String of a Declare is copied back, so the API's
        ' path lands in PathBuffer.
        Dim PathBuffer As String = Space(260)
        Dim Temp As Integer
        Temp = SHELL32_GetFolderPath(Nothing, aSpecialFolder, Nothing, Nothing, PathBuffer)
        ' The result is an HRESULT; any non-zero value, compared against False as 0, gives an
        ' empty path.
        If Temp <> False Then
            GetSpecialFolderPath = ""
        Else
            ' Keeps the text before the first null, dropping the space padding after it.
            Temp = InStr(PathBuffer, Chr(0))
            If Temp > 0 Then
                GetSpecialFolderPath = Microsoft.VisualBasic.Left(PathBuffer, Temp - 1)
            Else
                GetSpecialFolderPath = PathBuffer
            End If
        End If
    End Function

    Public Sub ListViewSetSpacing(ByVal LView As ListView, ByVal x As Integer, ByVal y As Integer)
        On Error Resume Next
        ' x fills the low 16 bits and y the high 16: x=80, y=60 gives 60*65536+80 = 3932240
        ' (&H3C0050); y above 32767 overflows Integer.
        Dim sp As Integer = (y * &H10000) + (x And &HFFFF)
        SendMessage(LView.Handle, &H1035, 0, sp)
    End Sub
End Module
