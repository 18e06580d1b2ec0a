''' <summary>
''' Reads and writes single key values in an INI-style settings file through the Unicode Win32
''' profile-string functions, taking file path, section and key; errors are swallowed by On Error
''' Resume Next.
''' </summary>
Module Iniwork
    'Unicode
    Private Declare Unicode Function GetPrivateProfileStringW Lib "kernel32.dll" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String,
        ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Unicode Function WritePrivateProfileStringW Lib "kernel32.dll" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Sub Release Lib "kernel32" Alias "RtlZeroMemory" (ByVal dest As Integer, ByVal dwLen As Integer)

    Public Sub writeINI(ByVal sINIFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        On Error Resume Next
        Dim i As Integer
        Dim tStream As System.IO.StreamWriter
        ' Append mode creates the file when absent and leaves existing text in place.
        tStream = New System.IO.StreamWriter(sINIFile, True, System.Text.Encoding.Unicode)
        tStream.Close()
        ' A value must fit on one line: "a" & vbCrLf & "b" is stored as "a  b".
        For i = 1 To Len(sValue)
            If Mid(sValue, i, 1) = vbCr Or Mid(sValue, i, 1) = vbLf Then Mid(sValue, i) = " "
        Next
        i = WritePrivateProfileStringW(New String(sSection.ToCharArray), New String(sKey.ToCharArray), New String(sValue.ToCharArray), New String(sINIFile.ToCharArray))
    End Sub
    Public Function sGetINI(ByVal sINIFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sdefault As String) As String
        On Error Resume Next
        Dim sTemp As String
        Dim lSize As Integer
        ' The API fills at most 8192 characters, null-terminated, or sdefault when the key is
        ' absent; TrimNullV cuts at the first null.
        sTemp = Space(8192)
        lSize = GetPrivateProfileStringW(New String(sSection.ToCharArray), New String(sKey.ToCharArray), New String(sdefault.ToCharArray), sTemp, 8192, New String(sINIFile.ToCharArray))
        sGetINI = TrimNullV(sTemp)
    End Function
End Module
