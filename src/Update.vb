Option Explicit On
Imports System.Net
Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System
Imports System.Runtime.InteropServices
Imports System.Text

Module Update
    Private version As String
    Public FormUPDloadType As Integer = 0 '0 - default, 1 - Startup
    ''' <summary>
    ''' Holds the running check thread. StartCheckUpdate creates a new one only while this is
    ''' Nothing, and RunCheckThread clears it when the check ends, so that entry point runs one
    ''' check at a time.
    ''' </summary>
    Private CheckThread As System.Threading.Thread = Nothing
    Private CheckContext As System.Threading.SynchronizationContext
    Public START_AUTO As Integer = 0
    Public ShowUPDwindow As Integer = 0
    Public curstateWindows As Integer = 0
    Public NeedReplaceApp As Integer = 0
    ''' <summary>
    ''' Holds the files CheckComplete decides should be downloaded. Each item's text is the relative
    ''' path, its first subitem holds the manifest's second field, and its second subitem's Tag
    ''' holds the expected checksum.
    ''' </summary>
    Public items As New List(Of System.Windows.Forms.ListViewItem)
    ''' <summary>
    ''' CheckUPD sets this to 0 when the server version is not newer and to 1 when it is newer. It
    ''' sets 5 when the version, file list or news could not be fetched or looked invalid.
    ''' </summary>
    Public NeedUPD As Integer = 0
    Public AvaliableUPD As Integer = 0
    Public WNew As String = ""

    Public CurVerOriginal As String = ""
    Public LastVerOriginal As String = ""

    ''' <summary>
    ''' Only the end of CheckComplete's file scan sets this to 1, so any path that exits earlier
    ''' leaves it unchanged.
    ''' </summary>
    Public EndCheckUPD As Integer = 0

    Public FileGeneralFile As String = "Calvara Registry Fix.exe"
    Public FileGeneralFileName As String = "Calvara Registry Fix"
    Public PresentContentLenght As Boolean = True

    ''' <summary>
    ''' Fetches the latest version string with a 5-second timeout. Any failure returns an empty
    ''' string, which CheckUPD treats as an invalid version.
    ''' </summary>
    Public Function GetLastVer() As String
        Try
            Dim webURL As String = "http://updates.example/download/UPD/LastVer.txt"
            Dim myRequest As HttpWebRequest = DirectCast(HttpWebRequest.Create(webURL), HttpWebRequest)
            myRequest.Timeout = 5000
            Dim myResponse As HttpWebResponse = DirectCast(myRequest.GetResponse(), HttpWebResponse)
            Dim myReader As Stream = myResponse.GetResponseStream()
            ' New Byte(100000) allocates 100001 bytes. Reading stops when the stream ends or the
            ' buffer is full, and the whole buffer, including its unused zero bytes, is then
            ' decoded.
            Dim buffer As Byte() = New Byte(100000) {}
            Dim dataToRead As Integer = buffer.Length
            Dim bytesRead As Integer = 0
            While dataToRead > 0
                Dim readCount As Integer = myReader.Read(buffer, bytesRead, dataToRead)
                If readCount = 0 Then
                    Exit While
                End If
                bytesRead += readCount
                dataToRead -= readCount
            End While
            myResponse.Close()
            Return ByteArrayToString(buffer)

        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Picks the news file according to CurLang. Unlike GetLastVer, it signals failure with "err",
    ''' which CheckUPD tests for.
    ''' </summary>
    Public Function GetWathNews() As String
        Try
            Dim webURL As String
            Select Case LCase(CurLang)
                Case LCase("russian.vlng")
                    webURL = "http://updates.example/download/UPD/LastVerNews_ru.txt"
                Case LCase("ukrainian")
                    webURL = "http://updates.example/download/UPD/LastVerNews_ua.txt"
                Case Else
                    webURL = "http://updates.example/download/UPD/LastVerNews.txt"
            End Select
            Dim myRequest As HttpWebRequest = DirectCast(HttpWebRequest.Create(webURL), HttpWebRequest)
            Dim myResponse As HttpWebResponse = DirectCast(myRequest.GetResponse(), HttpWebResponse)
            Dim myReader As Stream = myResponse.GetResponseStream()
            Dim buffer As Byte() = New Byte(100000) {}
            Dim dataToRead As Integer = buffer.Length
            Dim bytesRead As Integer = 0
            While dataToRead > 0
                Dim readCount As Integer = myReader.Read(buffer, bytesRead, dataToRead)
                If readCount = 0 Then
                    Exit While
                End If
                bytesRead += readCount
                dataToRead -= readCount
            End While
            myResponse.Close()
            Return ByteArrayToString(buffer)
        Catch ex As Exception
            Return "err"
        End Try
    End Function
    ''' <summary>
    ''' Downloads the file manifest the same way GetWathNews does. CheckComplete expects one
    ''' "path|text|checksum" entry per CRLF-separated line.
    ''' </summary>
    Public Function GetNewFile() As String
        Try
            Dim webURL As String
            Select Case LCase(CurLang)
                Case LCase("russian.vlng")
                    webURL = "http://updates.example/download/UPD/LastVerFile_ru.txt"
                Case LCase("ukrainian")
                    webURL = "http://updates.example/download/UPD/LastVerFile_ua.txt"
                Case Else
                    webURL = "http://updates.example/download/UPD/LastVerFile.txt"
            End Select
            Dim myRequest As HttpWebRequest = DirectCast(HttpWebRequest.Create(webURL), HttpWebRequest)
            Dim myResponse As HttpWebResponse = DirectCast(myRequest.GetResponse(), HttpWebResponse)
            Dim myReader As Stream = myResponse.GetResponseStream()
            Dim buffer As Byte() = New Byte(100000) {}
            Dim dataToRead As Integer = buffer.Length
            Dim bytesRead As Integer = 0
            While dataToRead > 0
                Dim readCount As Integer = myReader.Read(buffer, bytesRead, dataToRead)
                If readCount = 0 Then
                    Exit While
                End If
                bytesRead += readCount
                dataToRead -= readCount
            End While
            myResponse.Close()
            Return ByteArrayToString(buffer)
        Catch ex As Exception
            Return "err"
        End Try
    End Function
    Public Function ByteArrayToString(ByVal bytArray As Byte()) As String
        On Error Resume Next

        ' The bytes are decoded as UTF-16. The zero bytes in the unused tail of the buffer become
        ' Chr(0) characters, which the Replace below removes.
        Dim Decoded As String = System.Text.Encoding.Unicode.GetString(bytArray)
        Decoded = Replace(Decoded, Chr(0), "")
        ' A character with code 63 is stripped once from each end before the final Trim.
        If Asc(Mid(Decoded, Len(Decoded), 1)) = 63 Then
            Decoded = Left(Decoded, Len(Decoded) - 1)
        End If
        If Asc(Mid(Decoded, 1, 1)) = 63 Then
            Decoded = Right(Decoded, Len(Decoded) - 1)
        End If
        ByteArrayToString = Trim(Decoded)
    End Function
    ''' <summary>
    ''' Returns the file's MD5 as 32 uppercase hex digits. If the file cannot be opened or read, it
    ''' returns an empty string.
    ''' </summary>
    Public Function GetMD5Checksum(ByVal filePath As String) As String
        Try
            Dim crypto As New System.Security.Cryptography.MD5CryptoServiceProvider()
            Dim stream As New System.IO.FileStream(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read, 8192)
            crypto.ComputeHash(stream)
            stream.Close()
            Dim hash As Byte() = crypto.Hash
            Dim sb As New System.Text.StringBuilder()
            Dim b As Byte
            For Each b In hash
                ' X2 gives two uppercase digits per byte, and the comparison in CheckComplete is
                ' exact, so only manifest checksums written in uppercase can match.
                sb.Append(String.Format("{0:X2}", b))
            Next
            Return sb.ToString()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Resets every result field first, so callers can poll NeedUPD, AvaliableUPD and items afresh.
    ''' If a check thread is still running, the fields are reset but no second thread starts.
    ''' </summary>
    Public Function StartCheckUpdate() As Boolean
        On Error Resume Next

        curstateWindows = 0
        NeedReplaceApp = 0
        items.Clear()
        NeedUPD = 0
        AvaliableUPD = 0
        WNew = ""

        CurVerOriginal = ""
        LastVerOriginal = ""

        CheckContext = System.Threading.SynchronizationContext.Current
        If IsNothing(CheckThread) = True Then
            CheckThread = New System.Threading.Thread(AddressOf RunCheckThread)
            ' As a background thread it lets the process exit without waiting for a pending
            ' network request.
            CheckThread.IsBackground = True
            CheckThread.Start()
        End If

    End Function
    ''' <summary>
    ''' Runs on the background thread. Clearing CheckThread afterwards lets the next
    ''' StartCheckUpdate call start a new check.
    ''' </summary>
    Private Sub RunCheckThread(ByVal stateInfo As Object)
        On Error Resume Next
        CheckUPD()
        CheckThread = Nothing
    End Sub

    Public Sub CheckUPD()
        Dim LastVerUpdate As String = ""
        Dim FileListNew As String = ""
        On Error Resume Next

        Dim fv As FileVersionInfo = FileVersionInfo.GetVersionInfo(AppPath() + FileGeneralFile)

        CurVerOriginal = fv.ProductMajorPart & "." & fv.ProductMinorPart & "." & fv.ProductPrivatePart

        LastVerOriginal = GetLastVer()
        ' With the dots removed, "2.1.6" becomes "216". A length of 2 to 20 characters is taken as
        ' a plausible version; anything shorter or longer sets NeedUPD to 5.
        LastVerUpdate = LastVerOriginal.Replace(".", "")

        If Len(Trim(LastVerUpdate)) > 1 Then
            If New Version(LastVerOriginal) > New Version(CurVerOriginal) Then
                NeedUPD = 1
                FileListNew = GetNewFile()
                WNew = GetWathNews()
                curstateWindows = 1
            Else
                ' When the version is current and CheckAutoUPDLastFile is 0, the check ends here.
                ' NeedUPD stays 0 and CheckComplete is never called.
                If CheckAutoUPDLastFile = 0 Then Exit Sub
            End If
        Else
            NeedUPD = 5
        End If
        If Len(Trim(LastVerUpdate)) > 20 Then NeedUPD = 5
        ' When the version is current but checking continues, the manifest is still fetched so
        ' that individual files can be compared by checksum.
        If NeedUPD = 0 Then FileListNew = GetNewFile()
        If LCase(WNew) = LCase("err") Then NeedUPD = 5
        If LCase(FileListNew) = LCase("err") Then NeedUPD = 5

        ' For startup checks the results stay in the module fields and the file scan is skipped.
        If FormUPDloadType = 1 Then Exit Sub

        CheckComplete(CurVerOriginal, LastVerOriginal, WNew, FileListNew, NeedUPD)

    End Sub

    Public Sub CheckComplete(ByVal CurVers As String, ByVal lastVers As String, ByVal Wnews As String, ByVal ListNewFile As String, ByVal NeedUpdate As Integer)
        On Error Resume Next
        ' NeedUpdate 1 also marks the main application for replacement. NeedUpdate 5 leaves items
        ' empty and EndCheckUPD unchanged.
        Select Case NeedUpdate
            Case 1
                NeedReplaceApp = 1
            Case 5
                Exit Sub
        End Select
        Dim gg As Integer
        Dim FilesNew() As String
        Dim FilesNew2() As String
        FilesNew = Split(ListNewFile, vbCrLf)
        For gg = 0 To UBound(FilesNew)
            FilesNew2 = Split(FilesNew(gg), "|")
            ' An entry needs at least three fields, a checksum longer than one character, and a
            ' path that resolves inside the application folder. Any other entry is skipped
            ' silently.
            If UBound(FilesNew2) > 1 AndAlso Len(Trim(FilesNew2(2))) > 1 AndAlso IsInsideAppPath(Trim(FilesNew2(0))) Then
                If InitFileEX(AppPath() + Trim(FilesNew2(0))) = True Then
                    ' Only files whose current checksum differs from the manifest are considered.
                    ' An unreadable file yields "", which always differs because the manifest
                    ' checksum is longer than one character.
                    If Trim(GetMD5Checksum(AppPath() + Trim(FilesNew2(0)))) <> Trim(FilesNew2(2)) Then
                        ' InStr returns a position, and And with Not(NeedUpdate = 1), which is -1
                        ' or 0, keeps that position or turns it into 0. So the main executable and
                        ' Uninstall.exe are left out unless a version update is under way, and
                        ' Config.set is always left out. The empty branches mean "do not list".
                        If InStr(LCase(Trim(FilesNew2(0))), LCase("Calvara Registry Fix.exe")) And Not (NeedUpdate = 1) Then
                        ElseIf InStr(LCase(Trim(FilesNew2(0))), LCase("Config.set")) Then
                        ElseIf InStr(LCase(Trim(FilesNew2(0))), LCase("Uninstall.exe")) And Not (NeedUpdate = 1) Then
                        Else
                            AvaliableUPD = 1
                            Dim li2 As New System.Windows.Forms.ListViewItem
                            li2.Text = Trim(FilesNew2(0))
                            li2.SubItems.Add(1).Text = Trim(FilesNew2(1))
                            li2.SubItems.Add(2).Tag = Trim(FilesNew2(2))
                            li2.ImageIndex = 0
                            items.Add(li2)
                        End If
                    End If
                Else
                    ' This branch runs when InitFileEX returned False. Here the main executable is
                    ' listed even without a version update, while Uninstall.exe and Config.set
                    ' never are.
                    If InStr(LCase(Trim(FilesNew2(0))), LCase("Uninstall.exe")) Then
                    ElseIf InStr(LCase(Trim(FilesNew2(0))), LCase("Config.set")) Then
                    Else
                        AvaliableUPD = 1
                        Dim li2 As New System.Windows.Forms.ListViewItem
                        li2.Text = Trim(FilesNew2(0))
                        li2.SubItems.Add(1).Text = Trim(FilesNew2(1))
                        li2.SubItems.Add(2).Tag = Trim(FilesNew2(2))
                        li2.ImageIndex = 0
                        items.Add(li2)
                    End If
                End If
            End If
        Next
        EndCheckUPD = 1
    End Sub

    ''' <summary>
    ''' Resolves relName against the application folder and accepts it only if the result stays
    ''' inside that folder, so "..\x.dll" or an absolute path is rejected. Invalid path characters
    ''' raise an exception, which gives False.
    ''' </summary>
    Private Function IsInsideAppPath(ByVal relName As String) As Boolean
        Try
            Dim baseDir As String = AppPath()
            If String.IsNullOrEmpty(baseDir) Then baseDir = "."
            Dim basePath As String = Path.GetFullPath(baseDir)
            ' The trailing separator stops a sibling folder such as C:\AppOld from passing the
            ' prefix test for C:\App\.
            If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then basePath &= Path.DirectorySeparatorChar.ToString()
            Dim fullPath As String = Path.GetFullPath(Path.Combine(basePath, relName))
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

End Module
