Imports System.Net
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Update window for the program's files. It checks for a newer version and for changed components
''' on one background thread, and downloads files on another. The download thread writes either into
''' the application folder or to a file the user picks. Each background thread reports back to the
''' UI thread through Me.Invoke and the delegates declared at the end of the class.
''' </summary>
Public Class Form13
    ''' <summary>
    ''' Response of the download in progress. StartDownload sets it, and RunDownloadThread and
    ''' FormClosing close its stream when a download fails or the window closes mid-download.
    ''' </summary>
    Private theResponse As HttpWebResponse
    ''' <summary>
    ''' File being written by StartDownload. It is left open when StartDownload fails so that the
    ''' caller can close it before deleting or restoring the file.
    ''' </summary>
    Public writeStream As FileStream
    ''' <summary>
    ''' Non-Nothing while a check runs. Timer2_Tick starts a new check only when this is Nothing,
    ''' and RunCheckThread clears it when the check ends.
    ''' </summary>
    Dim CheckThread As Threading.Thread = Nothing
    Private CheckContext As System.Threading.SynchronizationContext
    ''' <summary>
    ''' Non-Nothing while a download runs. The link handlers start a download only when this is
    ''' Nothing, and RunDownloadThread clears it at the end.
    ''' </summary>
    Dim DownloadThread As Threading.Thread = Nothing
    Private DownloadContext As System.Threading.SynchronizationContext
    ''' <summary>
    ''' Full path chosen in the save dialog. It is used only when TypeOfUPD is 1.
    ''' </summary>
    Private FToSave As String
    ''' <summary>
    ''' Holds the relative file names copied from ListView1 when TypeOfUPD is 0, or a single
    ''' absolute URL when TypeOfUPD is 1. An entry whose size lookup fails is overwritten with the
    ''' "No_init_file_size" marker.
    ''' </summary>
    Private FileListToDownload(0) As String
    ''' <summary>
    ''' StartDownload sets this to 1 on any failure. It is reset only at the start of
    ''' RunDownloadThread, not between files.
    ''' </summary>
    Private ErrDownload As Integer = 0
    ''' <summary>
    ''' 0 means component update into the application folder. 1 means download of one file to
    ''' FToSave.
    ''' </summary>
    Private TypeOfUPD As Integer = 0
    ''' <summary>
    ''' Running byte count across every file of one run. With AllFileSizeWeb it gives a percentage
    ''' for the whole run, not for each file.
    ''' </summary>
    Private nRead As Integer = 0
    ''' <summary>
    ''' Sum of the sizes GetFileSizeWeb returned for the run's files.
    ''' </summary>
    Private AllFileSizeWeb As Long = 0
    ''' <summary>
    ''' Path of the file currently being written, or "ok" when nothing is in progress. FormClosing
    ''' reads it to remove or roll back a half-written file.
    ''' </summary>
    Private curDownFile As String = "ok"
    ''' <summary>
    ''' Expanded and collapsed window heights. Form13_Load replaces these defaults with values
    ''' computed from the control layout.
    ''' </summary>
    Private MaxS As Integer = 540
    Private MinS As Integer = 200
    ''' <summary>
    ''' On close, this releases the open download handles, undoes a half-finished file, stops both
    ''' worker threads and removes the ".old" backups left in the application folder.
    ''' </summary>
    Private Sub Form13_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' With Resume Next every step below is still attempted when an earlier one throws, for
        ' example when no download ever ran and theResponse is Nothing.
        On Error Resume Next
        Me.theResponse.GetResponseStream.Close()
        Me.writeStream.Close()
        ' A standalone download has no backup, so its partial file is simply deleted.
        If TypeOfUPD = 1 Then
            If LCase(curDownFile) <> LCase("ok") Then

                My.Computer.FileSystem.DeleteFile(curDownFile)

            End If
        Else
            If LCase(curDownFile) <> LCase("ok") Then

                ' A component download renamed the old file to ".old" before writing. If that
                ' backup exists, the partial file is deleted and the backup gets its name back.
                ' For example, "Lang\a.vlng.old" becomes "Lang\a.vlng" again. RenameFile takes
                ' only the new name, not a path.
                If InitFileEX(curDownFile & ".old") = True Then

                    My.Computer.FileSystem.DeleteFile(curDownFile)
                    My.Computer.FileSystem.RenameFile(curDownFile & ".old", GetFileNameOnly(curDownFile, True))

                Else
                    ' Without a backup, the partial file is removed only when its path contains
                    ' this executable name; otherwise it stays.
                    If InStr(LCase(curDownFile), LCase("Calvara Registry Fix.exe")) <> 0 Then

                        My.Computer.FileSystem.DeleteFile(curDownFile)

                    End If
                End If
            End If
        End If
        ' The threads are aborted only after the streams they use are closed and the file state is
        ' settled.
        If Not CheckThread Is Nothing Then
            CheckThread.Abort()
            CheckThread = Nothing
        End If
        If Not DownloadThread Is Nothing Then
            DownloadThread.Abort()
            DownloadThread = Nothing
        End If

        ' These backups exist after a successful component update, because RunDownloadThread keeps
        ' the old copy until the new one is written.
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara Registry Fix.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara Registry Backup.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara Registry Optimizer.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara Registry Search.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara StartUP Manager.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara Uninstall Manager.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara Disk Cleaner.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Schedule.exe.old")

    End Sub
    ''' <summary>
    ''' Load sets shared flags, clears backups and the listed language subfolders, and reads the
    ''' command line. It then loads language strings, sizes the window, and tunes the list view on
    ''' newer Windows. When FormUPDloadType is 0 it shows a result already stored in the shared
    ''' globals instead of waiting for Timer2.
    ''' </summary>
    Private Sub Form13_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        ShowUPDwindow = 1
        FormUPDloadType = 1
        LangPath = AppPath() & "Language"
        ' WinForms transparency shows only the parent's background, so the link is moved onto the
        ' picture box to draw over the image.
        LinkLabel6.Parent = PictureBox2

        ' The updater's own backup, made by the self-replace branch of RunDownloadThread, can be
        ' deleted now that the new copy is the one running.
        My.Computer.FileSystem.DeleteFile(AppPath() & "Update.exe.old")

        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara Registry Fix.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara Registry Backup.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara Registry Optimizer.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara Registry Search.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara StartUP Manager.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara Uninstall Manager.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara Disk Cleaner.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Schedule.exe.old")

        ' Each listed subfolder of Language is removed with all its contents if it exists.
        If InitFileEX(AppPath() & "Language\Schedule") = True Then

            My.Computer.FileSystem.DeleteDirectory(AppPath() & "Language\Schedule", FileIO.DeleteDirectoryOption.DeleteAllContents)

        End If
        If InitFileEX(AppPath() & "Language\Calvara Disk Cleaner") = True Then

            My.Computer.FileSystem.DeleteDirectory(AppPath() & "Language\Calvara Disk Cleaner", FileIO.DeleteDirectoryOption.DeleteAllContents)

        End If
        If InitFileEX(AppPath() & "Language\Calvara Registry Backup") = True Then

            My.Computer.FileSystem.DeleteDirectory(AppPath() & "Language\Calvara Registry Backup", FileIO.DeleteDirectoryOption.DeleteAllContents)

        End If
        If InitFileEX(AppPath() & "Language\Calvara Registry Fix") = True Then

            My.Computer.FileSystem.DeleteDirectory(AppPath() & "Language\Calvara Registry Fix", FileIO.DeleteDirectoryOption.DeleteAllContents)

        End If
        If InitFileEX(AppPath() & "Language\Calvara Registry Optimizer") = True Then

            My.Computer.FileSystem.DeleteDirectory(AppPath() & "Language\Calvara Registry Optimizer", FileIO.DeleteDirectoryOption.DeleteAllContents)

        End If
        If InitFileEX(AppPath() & "Language\Calvara Registry Search") = True Then

            My.Computer.FileSystem.DeleteDirectory(AppPath() & "Language\Calvara Registry Search", FileIO.DeleteDirectoryOption.DeleteAllContents)

        End If
        If InitFileEX(AppPath() & "Language\Calvara StartUP Manager") = True Then

            My.Computer.FileSystem.DeleteDirectory(AppPath() & "Language\Calvara StartUP Manager", FileIO.DeleteDirectoryOption.DeleteAllContents)

        End If
        If InitFileEX(AppPath() & "Language\Calvara Uninstall Manager") = True Then

            My.Computer.FileSystem.DeleteDirectory(AppPath() & "Language\Calvara Uninstall Manager", FileIO.DeleteDirectoryOption.DeleteAllContents)

        End If
        If InitFileEX(AppPath() & "Language\Update") = True Then

            My.Computer.FileSystem.DeleteDirectory(AppPath() & "Language\Update", FileIO.DeleteDirectoryOption.DeleteAllContents)

        End If
        ' The expanded height ends 55 px below LinkLabel3, and the collapsed height ends 55 px
        ' below Label5.
        MaxS = LinkLabel3.Top + LinkLabel3.Height + 55
        MinS = Label5.Top + Label5.Height + 55
        Dim sw As String
        ' The command line is read as "mode;name;checktype", split on semicolons, and needs at
        ' least three parts. For example, "startAUTO;MyApp;CheckComp" starts hidden, sets
        ' FileGeneralFile to "MyApp.exe" and sets CheckUPDType to 0.
        sw = Microsoft.VisualBasic.Command()
        If Len(Trim(sw)) > 1 Then
            Dim SWPap() As String
            SWPap = sw.Split(";")
            ' In automatic mode the window is hidden and fully transparent, so it does not flash.
            ' Form13_Shown keeps it hidden, and CheckComplete1 shows it only when there is
            ' something to offer.
            If LCase(SWPap(0)) = LCase("startAUTO") Then
                START_AUTO = 1
                Me.Visible = False
                Me.Opacity = 0
            End If
            If Len(Trim(SWPap(1))) > 1 Then
                FileGeneralFile = SWPap(1) & ".exe"
            End If
            ' Any third part other than "CheckComp" selects type 1. In automatic mode, type 1
            ' makes CheckComplete1 end the process as soon as no new version is found.
            If LCase(SWPap(2)) = LCase("CheckComp") Then
                CheckUPDType = 0
            Else
                CheckUPDType = 1
            End If
        End If

        ' The language strings must be loaded before the captions below are read from LanguageBD.
        Call GetSeting()
        Dim c As Control
        ' A control whose Tag holds a number receives the string at that index. An empty string
        ' leaves the designer text in place.
        For Each c In EnumerateAllControlsOnAForm(Me)
            If c.Tag <> "" Then
                If Trim(LanguageBD(Val(c.Tag))) <> "" Then
                    c.Text = LanguageBD(Val(c.Tag))
                End If
            End If
        Next c

        ' Tab pages, list columns and the dialog title have no Tag, so their captions are set
        ' directly.
        TabControl1.TabPages(0).Text = LanguageBD(364)
        TabControl1.TabPages(1).Text = LanguageBD(366)
        ListView1.Columns(0).Text = LanguageBD(367)
        ListView1.Columns(1).Text = LanguageBD(368)
        SaveFileDialog1.Title = LanguageBD(379)

        If FormUPDloadType = 0 Then
            Me.Height = MaxS
        Else
            Me.Height = MinS
        End If

        Label3.Parent = PictureBox2

        Dim currentversion As FileVersionInfo = FileVersionInfo.GetVersionInfo(AppPath() & FileGeneralFile)
        Label4.Text = LanguageBD(362) & " " & currentversion.ProductMajorPart & "." & currentversion.ProductMinorPart & "." & currentversion.ProductPrivatePart
        ' "Last version" shows the checking text until CheckComplete1 replaces it.
        Label5.Text = LanguageBD(363) + " " + LanguageBD(382)

        ' Both links are centred on the form's width, shifted 12 px left.
        LinkLabel1.Left = Me.Width \ 2 - LinkLabel1.Width \ 2 - 12
        LinkLabel5.Left = Me.Width \ 2 - LinkLabel5.Width \ 2 - 12

        ' This branch reuses NeedUPD, AvaliableUPD, items and the version strings from an earlier
        ' check, and disables Timer2 so that no second check runs.
        If FormUPDloadType = 0 Then
            If NeedUPD = 1 Or AvaliableUPD = 1 Then
                Timer2.Enabled = False
                Label4.Text = LanguageBD(362) + " " + CurVerOriginal
                Label5.Text = LanguageBD(363) + " " + LastVerOriginal
                ListView1.Items.AddRange(items.ToArray)
                ' The captions are chosen from the stored flags. A new version (NeedUPD 1) shows
                ' string 357 and the news text. Only changed components (NeedUPD 0, AvaliableUPD
                ' 1) shows strings 358 and 365.
                If NeedUPD = 0 Then
                    If AvaliableUPD = 1 Then
                        Label1.Text = LanguageBD(358)
                        TextBox1.Text = LanguageBD(365)
                    End If
                Else
                    Label1.Text = LanguageBD(357)
                    TextBox1.Text = WNew
                End If
                If AvaliableUPD = 1 Then
                    Me.Height = MaxS
                End If
            End If
        End If

        ' On Windows major version 6 and later the list view gets the Explorer theme plus full-row
        ' select and double buffering. The list lives on the second tab; that tab is selected
        ' while the list is reparented, and then the first tab is restored, all before the native
        ' calls on its Handle.
        If Convert.ToInt32(Val(GetOSv)) >= 6 Then
            TabControl1.SelectedIndex = 1
            Dim ListParent As Control = ListView1.Parent
            ListView1.Parent = Nothing
            ListView1.Parent = ListParent
            TabControl1.SelectedIndex = 0
            SetWindowTheme(ListView1.Handle, "explorer", Nothing)
            ' The extended style is read, extended and written back, so bits already set are kept.
            Dim extStyle As Integer = SendMessage(ListView1.Handle, LVM_GETEXTENDEDLISTVIEWSTYLE, 0, 0)
            extStyle = extStyle Or LVS_EX_FULLROWSELECT Or LVS_EX_DOUBLEBUFFER
            SendMessage(ListView1.Handle, LVM_SETEXTENDEDLISTVIEWSTYLE, 0, extStyle)
        End If

        ProgLoadComplete = 7
    End Sub
    ''' <summary>
    ''' "Update now": the form collapses to the progress view and starts a component download
    ''' (TypeOfUPD 0) of every name listed in ListView1.
    ''' </summary>
    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked

        TypeOfUPD = 0
        Me.Height = MinS
        TabControl1.Visible = False
        ProgressBar1.Visible = True
        LinkLabel1.Visible = False
        Label4.Visible = False
        Label5.Visible = False

        ' The bar runs as a marquee until the sizes are known. ChangeTexts switches it to blocks
        ' once real percentages arrive.
        If ProgressBar1.Style = ProgressBarStyle.Blocks Then
            ProgressBar1.MarqueeAnimationSpeed = 20
            ProgressBar1.Style = ProgressBarStyle.Marquee
        End If

        DownloadContext = System.Threading.SynchronizationContext.Current

        Label1.Text = LanguageBD(388)

        ' The names are copied on the UI thread so that the worker never reads the list view. An
        ' empty list gives a zero-length array. Both worker loops then do nothing, and
        ' DownloadComplete(False) reports success.
        ReDim FileListToDownload(ListView1.Items.Count - 1)
        Dim i As Integer
        For i = 0 To ListView1.Items.Count - 1
            FileListToDownload(i) = ListView1.Items.Item(i).Text
        Next
        ' A click while a download thread is alive starts nothing new. RunDownloadThread clears
        ' the field when it finishes.
        If IsNothing(DownloadThread) Then
            DownloadThread = New Threading.Thread(AddressOf RunDownloadThread)
            DownloadThread.IsBackground = True
            DownloadThread.Start()
        End If

    End Sub
    ''' <summary>
    ''' Timer2 starts one check. It clears every shared result and disables itself, so a later tick
    ''' cannot start a second check over the first.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick

        On Error Resume Next
        curstateWindows = 0
        NeedReplaceApp = 0
        items.Clear()
        NeedUPD = 0
        AvaliableUPD = 0
        WNew = ""
        CurVerOriginal = ""
        LastVerOriginal = ""
        Timer2.Enabled = False

        CheckContext = System.Threading.SynchronizationContext.Current
        ' CheckThread is Nothing again only after RunCheckThread has finished.
        If IsNothing(CheckThread) Then
            CheckThread = New Threading.Thread(AddressOf RunCheckThread)
            CheckThread.IsBackground = True
            CheckThread.Start()
        End If

    End Sub
    ''' <summary>
    ''' Downloads the installer to a path the user chooses, using TypeOfUPD 1 with a single fixed
    ''' URL. NeedReplaceApp is cleared so that the completion view offers no restart.
    ''' </summary>
    Private Sub LinkLabel2_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        On Error Resume Next
        SaveFileDialog1.FileName = "Calvara Registry Fix Setup.exe"
        SaveFileDialog1.Filter = LanguageBD(378) & "|*.*"
        If SaveFileDialog1.ShowDialog() = DialogResult.OK Then

            FToSave = SaveFileDialog1.FileName
            SaveFileDialog1.FileName = ""

            Me.Height = MinS
            TabControl1.Visible = False
            ProgressBar1.Visible = True
            LinkLabel1.Visible = False
            Label4.Visible = False
            Label5.Visible = False
            NeedReplaceApp = 0
            DownloadContext = System.Threading.SynchronizationContext.Current
            TypeOfUPD = 1
            Label1.Text = LanguageBD(388)
            ReDim FileListToDownload(0)
            FileListToDownload(0) = "http://www.softupdates.example/Download/Calvara%20Registry%20Fix%20Setup.exe"

            If IsNothing(DownloadThread) Then
                DownloadThread = New Threading.Thread(AddressOf RunDownloadThread)
                DownloadThread.IsBackground = True
                DownloadThread.Start()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Sends a GET request and returns the Content-Length header, closing the body unread. Any
    ''' request failure returns 0. An unknown length (-1) returns 1 and clears PresentContentLenght,
    ''' so progress is shown as bytes only. For example, a server that sends no length yields 1, and
    ''' the bar stays a marquee.
    ''' </summary>
    Function GetFileSizeWeb(ByVal str As String) As Long
        Dim PageLoad As HttpWebRequest
        Dim TempResponse As HttpWebResponse
        Try
            PageLoad = HttpWebRequest.Create(str)
            PageLoad.Method = "GET"
            TempResponse = PageLoad.GetResponse
        Catch ex As Exception
            Return 0
        End Try

        Dim fileL As Long = TempResponse.ContentLength
        TempResponse.GetResponseStream.Close()

        If fileL = -1 Then
            fileL = 1
            PresentContentLenght = False
        End If
        Return fileL

    End Function
    ''' <summary>
    ''' Runs on the download thread in two passes: first all file sizes are summed, then each file
    ''' is downloaded. Component names are mapped to the server's UPD folder with backslashes turned
    ''' into slashes and ".update" appended. For example, "Lang\a.vlng" is requested as
    ''' ".../UPD/Lang/a.vlng.update" and saved as AppPath &amp; "Lang\a.vlng".
    ''' </summary>
    Private Sub RunDownloadThread(ByVal stateInfo As Object)
        On Error Resume Next
        AllFileSizeWeb = 0
        nRead = 0
        ErrDownload = 0
        curDownFile = "ok"
        ' Starts as True for each run. Any file of unknown length switches the whole run to
        ' byte-only progress.
        PresentContentLenght = True
        Dim i As Integer

        Dim fileL As Long
        If TypeOfUPD = 1 Then

            For i = 0 To UBound(FileListToDownload)

                fileL = GetFileSizeWeb(FileListToDownload(i))
                If fileL > 0 Then
                    AllFileSizeWeb = AllFileSizeWeb + fileL
                Else
                    ' The marker replaces the name, and the download pass still processes this
                    ' entry with the marker in place of the name.
                    FileListToDownload(i) = "No_init_file_size"
                End If

            Next

            ' The first report carries the total size and 0 bytes read, so the label shows the
            ' size before any data arrives.
            Dim changeTextSafe2 As New ChangeTextControl(AddressOf ChangeTexts)

            Me.Invoke(changeTextSafe2, New Object() {AllFileSizeWeb, 0, 0, 0})

            For i = 0 To UBound(FileListToDownload)
                ' curDownFile names the target only while a download is in progress, so
                ' FormClosing knows which file to delete.
                curDownFile = FToSave
                StartDownload(FileListToDownload(i), FToSave)
                curDownFile = "ok"
                ' On failure the handles are closed first, because an open FileStream would keep
                ' the partial file from being deleted.
                If ErrDownload = 1 Then
                    Me.theResponse.GetResponseStream.Close()
                    Me.writeStream.Close()
                    My.Computer.FileSystem.DeleteFile(FToSave)
                End If
            Next

        Else

            For i = 0 To UBound(FileListToDownload)

                ' Names that resolve outside the application folder are skipped in both passes.
                If Not IsInsideAppFolder(FileListToDownload(i)) Then Continue For

                fileL = GetFileSizeWeb(Replace("http://www.softupdates.example/download/UPD/" & FileListToDownload(i), "\", "/") & ".update")
                If fileL > 0 Then
                    AllFileSizeWeb = AllFileSizeWeb + fileL
                Else
                    FileListToDownload(i) = "No_init_file_size"
                End If

            Next

            Dim changeTextSafe2 As New ChangeTextControl(AddressOf ChangeTexts)

            Me.Invoke(changeTextSafe2, New Object() {AllFileSizeWeb, 0, 0, 0})

            For i = 0 To UBound(FileListToDownload)

                If Not IsInsideAppFolder(FileListToDownload(i)) Then Continue For

                ' A name containing "Update.exe" but not "Update.exe.config" is the updater
                ' itself. A running executable cannot be overwritten, so it is downloaded beside
                ' itself as ".Update" and swapped by renaming.
                If InStr(LCase(FileListToDownload(i)), LCase("Update.exe")) And Not InStr(LCase(FileListToDownload(i)), LCase("Update.exe.config")) Then
                    NeedReplaceApp = 1

                    curDownFile = Replace(AppPath() & "\" & FileListToDownload(i), "\\", "\") & ".Update"

                    StartDownload(Replace("http://www.softupdates.example/download/UPD/" & FileListToDownload(i), "\", "/") & ".update", Replace(AppPath() & "\" & FileListToDownload(i), "\\", "\") & ".Update")

                    curDownFile = "ok"
                    If ErrDownload = 0 Then

                        Dim ProcessName As String = Diagnostics.Process.GetCurrentProcess().ProcessName
                        ' The running file is renamed to ".old" first, which frees its name for
                        ' the new copy. Form13_Load deletes the ".old" file on the next start.
                        ' This relies on the process name matching the executable file name.
                        My.Computer.FileSystem.RenameFile(AppPath() & ProcessName & ".exe", ProcessName & ".exe.old")
                        My.Computer.FileSystem.RenameFile(AppPath() & ProcessName & ".exe.Update", ProcessName & ".exe")

                    End If
                Else
                    ' A stale backup is removed first, so renaming the current file to ".old"
                    ' cannot collide. The current file is then kept as ".old" until the new one is
                    ' complete.
                    If InitFileEX(Replace(AppPath() & "\" & FileListToDownload(i), "\\", "\") & ".old") = True Then

                        My.Computer.FileSystem.DeleteFile(Replace(AppPath() & "\" & FileListToDownload(i), "\\", "\") & ".old")

                    End If

                    If InitFileEX(Replace(AppPath() & "\" & FileListToDownload(i), "\\", "\")) = True Then

                        My.Computer.FileSystem.RenameFile(Replace(AppPath() & "\" & FileListToDownload(i), "\\", "\"), GetFileNameOnly(Replace(AppPath() & "\" & FileListToDownload(i), "\\", "\"), True) & ".old")

                    End If
                    curDownFile = Replace(AppPath() & "\" & FileListToDownload(i), "\\", "\")

                    StartDownload(Replace("http://www.softupdates.example/download/UPD/" & FileListToDownload(i), "\", "/") & ".update", Replace(AppPath() & "\" & FileListToDownload(i), "\\", "\"))

                    curDownFile = "ok"

                    ' Once the download succeeds, the backup is no longer needed.
                    If ErrDownload = 0 Then

                        If InitFileEX(Replace(AppPath() & "\" & FileListToDownload(i), "\\", "\") & ".old") = True Then

                            My.Computer.FileSystem.DeleteFile(Replace(AppPath() & "\" & FileListToDownload(i), "\\", "\") & ".old")

                        End If
                    Else
                        ' On failure the handles are closed, the partial file is deleted when a
                        ' backup exists, and the backup is renamed back to the original name.
                        Me.theResponse.GetResponseStream.Close()
                        Me.writeStream.Close()
                        If InitFileEX(Replace(AppPath() & "\" & FileListToDownload(i), "\\", "\") & ".old") = True Then

                            My.Computer.FileSystem.DeleteFile(Replace(AppPath() & "\" & FileListToDownload(i), "\\", "\"))

                        End If
                        My.Computer.FileSystem.RenameFile(Replace(AppPath() & "\" & FileListToDownload(i), "\\", "\") & ".old", GetFileNameOnly(Replace(AppPath() & "\" & FileListToDownload(i), "\\", "\"), True))

                    End If
                End If

            Next
        End If

        ' Success is reported only here. Every failure already posted DownloadComplete(True) from
        ' inside StartDownload.
        If ErrDownload = 0 Then
            Dim DlCmplt As New DownloadCompleteCtr(AddressOf DownloadComplete)

            Me.Invoke(DlCmplt, New Object() {False})

        End If
        ' Clearing the field lets a later click start another download.
        DownloadThread = Nothing
    End Sub
    ''' <summary>
    ''' Resolves a relative name against the full application folder and accepts it only when the
    ''' result still lies under that folder. For example, with base "C:\App\", "..\x.dll" resolves
    ''' to "C:\x.dll" and is rejected. Leading slashes are stripped so that Combine does not treat
    ''' the name as rooted. The trailing separator keeps "C:\AppX\..." from matching "C:\App". Any
    ''' exception returns False.
    ''' </summary>
    Private Function IsInsideAppFolder(ByVal relName As String) As Boolean
        Try
            Dim baseDir As String = AppPath()
            If String.IsNullOrEmpty(baseDir) Then baseDir = "."
            baseDir = Path.GetFullPath(baseDir)
            If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                baseDir &= Path.DirectorySeparatorChar
            End If
            Dim target As String = Path.GetFullPath(Path.Combine(baseDir, relName.TrimStart("\"c, "/"c)))
            Return target.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens the response, creates or truncates the target file, and copies the body in 4096-byte
    ''' chunks, reporting progress on every chunk. On any failure it sets ErrDownload, posts
    ''' DownloadComplete(True) and returns with the handles still open.
    ''' </summary>
    Sub StartDownload(ByVal LinkToFile As String, ByVal PathForSave As String)
        Dim PageLoad As HttpWebRequest
        Try
            PageLoad = HttpWebRequest.Create(LinkToFile)
            theResponse = PageLoad.GetResponse
            writeStream = New FileStream(PathForSave, FileMode.Create)
        Catch ex As Exception
            ErrDownload = 1
            Dim DlCmplt As New DownloadCompleteCtr(AddressOf DownloadComplete)
            Me.Invoke(DlCmplt, New Object() {True})
            Exit Sub
        End Try

        Dim changeTextSafe As New ChangeTextControl(AddressOf ChangeTexts)

        ' The stopwatch runs only while chunks are read and written, and restarts every five
        ' chunks.
        Dim timer As New Stopwatch()
        Dim averageSpeed As Double = -1
        Dim count As Integer = 0

        While True

            timer.Start()

            Dim buffer(4095) As Byte
            Try

                Dim intSize As Integer = theResponse.GetResponseStream.Read(buffer, 0, 4096)

                nRead += intSize

                ' The percentage is for the whole run: bytes read in all files times 100, divided
                ' by the summed size. For example, 300000 of 1200000 gives 25.
                Dim perc As Int16
                If Not PresentContentLenght Then
                    perc = 0
                Else
                    perc = ((nRead * 100L) / (AllFileSizeWeb))
                End If
                ' The report is sent before the end-of-stream check, so the final total is shown.
                Me.Invoke(changeTextSafe, New Object() {AllFileSizeWeb, nRead, perc, averageSpeed})

                If intSize = 0 Then
                    ' A zero-length read ends the stream. A body shorter than Content-Length
                    ' counts as a failure. An unknown length (-1) never triggers this.
                    If writeStream.Length < theResponse.ContentLength Then Throw New IOException()
                    Exit While
                End If

                writeStream.Write(buffer, 0, intSize)

                timer.Stop()

                count += 1

                If count >= 5 Then
                    ' Speed is five chunks' bytes over their elapsed time. For example, 20480
                    ' bytes in 400 ms gives 51200 bytes per second. It stays -1 until the first
                    ' five chunks are done.
                    averageSpeed = 4096 * 5 / (timer.ElapsedMilliseconds / 1000.0)
                    timer.Reset()
                    count = 0
                End If

            Catch ex As Exception
                ErrDownload = 1

                Dim DlCmplt As New DownloadCompleteCtr(AddressOf DownloadComplete)
                Me.Invoke(DlCmplt, New Object() {True})

                Exit Sub
            End Try
        End While
        ' The handles are closed only on success. On failure the caller closes them.
        Me.theResponse.GetResponseStream.Close()
        Me.writeStream.Close()
    End Sub
    ''' <summary>
    ''' Runs on the UI thread. A cancelled run shows the error text and hides the bar. A finished
    ''' run shows the message for its TypeOfUPD, fills the bar, and offers the restart link when
    ''' files of the running program were replaced.
    ''' </summary>
    Sub DownloadComplete(ByVal cancelled As Boolean)
        On Error Resume Next
        If cancelled = True Then
            Label1.Text = LanguageBD(361)
            ProgressBar1.Visible = False
        Else
            If TypeOfUPD = 0 Then
                Label1.Text = LanguageBD(375)
            Else
                Label1.Text = LanguageBD(383)
            End If

            ' NeedReplaceApp is set by the self-replace branch of RunDownloadThread or by a
            ' new-version result in CheckComplete1.
            If NeedReplaceApp = 1 Then

                LinkLabel5.Visible = True

            End If

            ProgressBar1.Value = ProgressBar1.Maximum
            ProgressBar1.Style = ProgressBarStyle.Blocks
        End If
    End Sub
    ''' <summary>
    ''' Runs on the UI thread. Positions are shown in Kb, bytes divided by 1024 and rounded to two
    ''' places; for example, 5120 shows as 5. With no known length only the downloaded amount is
    ''' shown, over a marquee bar.
    ''' </summary>
    Sub ChangeTexts(ByVal length As Long, ByVal position As Integer, ByVal percent As Integer, ByVal speed As Double)
        On Error Resume Next
        If Not PresentContentLenght Then
            Label1.Text = LanguageBD(376) & " " & Math.Round(position / 1024.0, 2) & " Kb"
            If ProgressBar1.Style = ProgressBarStyle.Blocks Then
                ProgressBar1.Style = ProgressBarStyle.Marquee
            End If
        Else
            Label1.Text = LanguageBD(376) & " " & Math.Round(position / 1024.0, 2) & " Kb " & LanguageBD(377) & " " & Math.Round(length / 1024.0, 2) & " Kb (" & percent & "%)"
            ' The bar switches to blocks on the first report that carries a real percentage.
            If ProgressBar1.Style = ProgressBarStyle.Marquee Then
                ProgressBar1.MarqueeAnimationSpeed = 100
                ProgressBar1.Style = ProgressBarStyle.Blocks
            End If
            ' Resume Next passes over a value outside the bar's range.
            ProgressBar1.Value = percent
        End If

    End Sub
    ''' <summary>
    ''' Same as the installer link, but downloads the ZIP package to the path the user chooses.
    ''' </summary>
    Private Sub LinkLabel4_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel4.LinkClicked

        On Error Resume Next
        SaveFileDialog1.FileName = "Calvara Registry Fix.zip"
        SaveFileDialog1.Filter = LanguageBD(378) & "|*.*"
        If SaveFileDialog1.ShowDialog() = DialogResult.OK Then

            FToSave = SaveFileDialog1.FileName
            SaveFileDialog1.FileName = ""

            Me.Height = MinS
            TabControl1.Visible = False
            ProgressBar1.Visible = True
            LinkLabel1.Visible = False
            Label4.Visible = False
            Label5.Visible = False
            NeedReplaceApp = 0
            DownloadContext = System.Threading.SynchronizationContext.Current
            TypeOfUPD = 1
            Label1.Text = LanguageBD(388)
            ReDim FileListToDownload(0)
            FileListToDownload(0) = "http://www.softupdates.example/Download/Calvara%20Registry%20Fix.zip"

            If IsNothing(DownloadThread) Then
                DownloadThread = New Threading.Thread(AddressOf RunDownloadThread)
                DownloadThread.IsBackground = True
                DownloadThread.Start()
            End If

        End If
    End Sub
    Private Sub LinkLabel3_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel3.LinkClicked

        On Error Resume Next
        ' The address is opened by the shell in the default browser.
        System.Diagnostics.Process.Start("http://softupdates.example/")

    End Sub
    ''' <summary>
    ''' Applies the update. It ends every process of the main program and the first process of each
    ''' listed tool, removes the ".old" backups, starts the main executable again and ends this
    ''' process. Indexing (0) throws when a tool is not running, and Resume Next moves on to the
    ''' next line.
    ''' </summary>
    Private Sub LinkLabel5_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel5.LinkClicked

        On Error Resume Next
        Dim RFix As Process() = Process.GetProcessesByName("Calvara Registry Fix")

        For Each Proc As Process In RFix
            Proc.Kill()
        Next
        Process.GetProcessesByName("Calvara Disk Cleaner")(0).Kill()
        Process.GetProcessesByName("Calvara Registry Backup")(0).Kill()
        Process.GetProcessesByName("Calvara Registry Optimizer")(0).Kill()
        Process.GetProcessesByName("Calvara Registry Search")(0).Kill()
        Process.GetProcessesByName("Calvara StartUP Manager")(0).Kill()
        Process.GetProcessesByName("Calvara Uninstall Manager")(0).Kill()

        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara Registry Fix.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara Registry Backup.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara Registry Optimizer.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara Registry Search.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara StartUP Manager.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara Uninstall Manager.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Calvara Disk Cleaner.exe.old")
        My.Computer.FileSystem.DeleteFile(AppPath() & "Schedule.exe.old")

        System.Diagnostics.Process.Start(AppPath() & FileGeneralFile)
        Process.GetCurrentProcess().Kill()

    End Sub
    ''' <summary>
    ''' Runs CheckUPD on the worker thread, then clears CheckThread so that Timer2_Tick can start
    ''' another check.
    ''' </summary>
    Private Sub RunCheckThread(ByVal stateInfo As Object)
        On Error Resume Next
        CheckUPD()
        CheckThread = Nothing
    End Sub
    ''' <summary>
    ''' Runs on the check thread. It reads the local version and the server's latest version, then
    ''' fetches the file list, and the news when the server version is newer. The result is encoded
    ''' in NeedUPD: 1 new version, 0 no new version, 5 no usable version, 6 a fetch returned "err".
    ''' The result is posted to CheckComplete1 only when FormUPDloadType is 1.
    ''' </summary>
    Public Sub CheckUPD()
        Dim LastVer As String = ""
        Dim TmpListNewFile As String = ""
        On Error Resume Next
        Dim currentversion As FileVersionInfo = FileVersionInfo.GetVersionInfo(AppPath() & FileGeneralFile)
        CurVerOriginal = currentversion.ProductMajorPart & "." & currentversion.ProductMinorPart & "." & currentversion.ProductPrivatePart
        LastVerOriginal = GetLastVer()
        ' Dots are removed only for the length checks. "2.1.5" becomes "215" and passes. An empty
        ' or one-character reply gives status 5, as does a reply longer than 20 characters.
        LastVer = LastVerOriginal.Replace(".", "")
        If Len(Trim(LastVer)) > 1 Then
            ' System.Version compares part by part as numbers, so "2.10.0" counts as newer than
            ' "2.9.0".
            If New Version(LastVerOriginal) > New Version(CurVerOriginal) Then
                NeedUPD = 1
                TmpListNewFile = GetNewFile()
                'WATCH FOR NEWS
                WNew = GetWathNews()
                curstateWindows = 1
            End If
        Else
            NeedUPD = 5
        End If
        ' With no new version the file list is still fetched, so that changed components can be
        ' offered.
        If NeedUPD = 0 Then
            TmpListNewFile = GetNewFile()
        End If
        If Len(Trim(LastVer)) > 20 Then
            NeedUPD = 5
        End If
        ' An "err" reply to either fetch turns a new-version result into status 6.
        If NeedUPD = 1 Then
            If LCase(WNew) = LCase("err") Then
                NeedUPD = 6
            End If
            If LCase(TmpListNewFile) = LCase("err") Then
                NeedUPD = 6
            End If
        End If
        If FormUPDloadType = 1 Then
            Dim CheckComlt As New CheckCompleteCtr(AddressOf CheckComplete1)

            Me.Invoke(CheckComlt, New Object() {CurVerOriginal, LastVerOriginal, WNew, TmpListNewFile, NeedUPD})

        End If
    End Sub
    ''' <summary>
    ''' Runs on the UI thread. Statuses 5 and 6 show an error and stop; in automatic mode they end
    ''' the process. Otherwise each line of ListNewFile is read as "name|description|md5", and a
    ''' file is offered when it is missing locally or its MD5 differs, except for the exclusions
    ''' below.
    ''' </summary>
    Public Sub CheckComplete1(ByVal CurVers As String, ByVal lastVers As String, ByVal Wnews As String, ByVal ListNewFile As String, ByVal NeedUpdate As Integer)
        On Error Resume Next
        Select Case NeedUpdate
            Case 1
                NeedReplaceApp = 1
                Label1.Text = LanguageBD(357)
                TextBox1.Text = Wnews
            Case 5
                Label1.Text = LanguageBD(380)
                Label5.Text = LanguageBD(363) + " " + LanguageBD(381)
                ' In automatic mode nothing is shown on failure; the process ends at once.
                If START_AUTO = 1 Then
                    Process.GetCurrentProcess().Kill()
                    End
                End If
                Exit Sub
            Case 6
                Label1.Text = LanguageBD(361)
                Label5.Text = LanguageBD(363) + " " + LanguageBD(381)
                If START_AUTO = 1 Then
                    Process.GetCurrentProcess().Kill()
                    End
                End If
                Exit Sub
            Case Else
                Label1.Text = LanguageBD(356)
                TextBox1.Text = ""
                ' A version-only check (CheckUPDType 1) in automatic mode ends the process when no
                ' new version exists, before components are compared.
                If CheckUPDType = 1 Then
                    If START_AUTO = 1 Then
                        Process.GetCurrentProcess().Kill()
                        End
                    End If
                End If
        End Select

        If CurVers = "" Then
            Label4.Text = LanguageBD(362) + " - - -"
        Else
            Label4.Text = LanguageBD(362) + " " + CurVers
        End If

        Label5.Text = LanguageBD(363) + " " + lastVers
        Dim i As Integer = 0
        ' For example, the line "Lang\a.vlng|Translation|<hash>" gives the name "Lang\a.vlng", the
        ' description "Translation" and the expected hash in Apps(2).
        Dim xt() As String = Split(ListNewFile, vbNewLine)
        ListView1.Items.Clear()
        ' At least three lines are needed for any file to be listed. Within them, only lines with
        ' three fields and a hash longer than one character count.
        If UBound(xt) > 1 Then
            For i = 0 To UBound(xt)
                Dim Apps() As String = Split(xt(i), "|")
                If UBound(Apps) > 1 AndAlso Len(Trim(Apps(2))) > 1 Then
                    If InitFileEX(AppPath() & Trim(Apps(0))) = True Then
                        Dim MD5gen As String = ""
                        ' A file whose MD5 equals the listed hash is skipped.
                        MD5gen = Trim(GetMD5Checksum(AppPath() & Trim(Apps(0))))
                        If Len(MD5gen) > 1 Then
                            If MD5gen <> Trim(Apps(2)) Then
                                ' The empty branches skip a file. The main executable (but not its
                                ' config) and "Uninstall.exe" are skipped unless a new version is
                                ' available. "Config.set" is always skipped.
                                If (InStr(LCase(Trim(Apps(0))), LCase("Calvara Registry Fix.exe")) And (Not NeedUpdate = 1) And Not (LCase(Trim(Apps(0))) = LCase("Calvara Registry Fix.exe.config"))) Then
                                ElseIf InStr(LCase(Trim(Apps(0))), LCase("Config.set")) Then
                                ElseIf (InStr(LCase(Trim(Apps(0))), LCase("Uninstall.exe")) And (Not NeedUpdate = 1)) Then
                                Else
                                    AvaliableUPD = 1

                                    Dim lvi As New ListViewItem

                                    With lvi

                                        ' первый столбец - заголовок строки
                                        .Text = Trim(Apps(0))

                                        ' остальные - подзаголовки
                                        .SubItems.Add(1).Text = Trim(Apps(1))
                                        ' The expected hash is kept in the Tag of the second
                                        ' subitem.
                                        .SubItems.Add(2).Tag = Trim(Apps(2))

                                        ' Какая иконка будет показана в ListView
                                        .ImageIndex = 0

                                    End With

                                    ' Добавляем элемент в ListView
                                    items.Add(lvi)
                                End If
                            End If
                        End If
                    Else
                        ' A missing local file is offered unless it is "Uninstall.exe" or
                        ' "Config.set".
                        If InStr(LCase(Trim(Apps(0))), LCase("Uninstall.exe")) Then
                        ElseIf InStr(LCase(Trim(Apps(0))), LCase("Config.set")) Then
                        Else
                            AvaliableUPD = 1

                            Dim lvi As New ListViewItem

                            With lvi

                                ' первый столбец - заголовок строки
                                .Text = Trim(Apps(0))

                                ' остальные - подзаголовки
                                .SubItems.Add(1).Text = Trim(Apps(1))
                                .SubItems.Add(2).Tag = Trim(Apps(2))

                                ' Какая иконка будет показана в ListView
                                .ImageIndex = 0

                            End With

                            ' Добавляем элемент в ListView
                            items.Add(lvi)
                        End If
                    End If
                End If
            Next
        End If

        ' items is the shared list that Form13_Load also adds from when FormUPDloadType is 0.
        ListView1.Items.AddRange(items.ToArray)
        If NeedUpdate = 0 Then
            If AvaliableUPD = 1 Then
                Label1.Text = LanguageBD(358)
                TextBox1.Text = LanguageBD(365)
            End If
        End If
        ' The window expands to show the list only when something can be downloaded. Otherwise the
        ' "not found" text (359) replaces the status.
        If AvaliableUPD = 1 Then
            If FormUPDloadType = 1 Then
                Me.Height = MaxS
            End If
        Else
            Label1.Text = LanguageBD(359)
        End If
        If FormUPDloadType = 1 Then
            Timer2.Enabled = False
        End If
        ' In automatic mode, a check that found nothing to download ends the process.
        If AvaliableUPD <> 1 Then
            If START_AUTO = 1 Then
                Process.GetCurrentProcess().Kill()
                End
            End If
        End If
        ' Reached in automatic mode only when downloads are available, so the window appears only
        ' then.
        Me.Visible = True
    End Sub

    ''' <summary>
    ''' Fills strings 356 to 388 from a built-in English or Ukrainian table, or otherwise from the
    ''' UPDATE section of the chosen language file. It then applies them to every control whose Tag
    ''' holds an index.
    ''' </summary>
    Sub SetLanguage()
        On Error Resume Next
        Dim i As Integer
        Dim f As String
        Select Case LCase(CurLang)
            Case LCase("English [Default]"), LCase("English")
                LanguageBD(356) = "Check updates. Please wait..."
                LanguageBD(357) = "Available new version!"
                LanguageBD(358) = "Available new components!"
                LanguageBD(359) = "Updates not found!"
                LanguageBD(360) = "Downloading updates. Please wait..."
                LanguageBD(361) = "Error. Please try again later."
                LanguageBD(362) = "Current version:"
                LanguageBD(363) = "Last version:"
                LanguageBD(364) = "What new?"
                LanguageBD(365) = "Available new components for program. More information on the tab: ""List of downloadable files"""
                LanguageBD(366) = "List of downloadable files"
                LanguageBD(367) = "File Name"
                LanguageBD(368) = "Description"
                LanguageBD(369) = "Update Now"
                LanguageBD(370) = "Apply Now"
                LanguageBD(371) = "Download installer (Setup EXE-file)"
                LanguageBD(372) = "Download portable version (ZIP-archive)"
                LanguageBD(373) = "Visit the Website and download the new version"
                LanguageBD(374) = "Software Update"
                LanguageBD(375) = "Update Complete!"
                LanguageBD(376) = "Downloaded"
                LanguageBD(377) = "of"
                LanguageBD(378) = "All files"
                LanguageBD(379) = "Select a folder to save the file"
                LanguageBD(380) = "Unable to connect. Check your Internet connection!"
                LanguageBD(381) = "Unknown"
                LanguageBD(382) = "Checking..."
                LanguageBD(383) = "Download is complete!"
                LanguageBD(384) = "Check for updates:"
                LanguageBD(385) = "Check for new version of the program at startup"
                LanguageBD(386) = "Check for new components at startup (for example, translation files)."
                LanguageBD(387) = "Check for updates"
                LanguageBD(388) = "Preparing for download. Wait..."
                Dim c As Control
                For Each c In EnumerateAllControlsOnAForm(Me)
                    If c.Tag <> "" Then
                        f = LanguageBD(c.Tag)
                        If Trim(f) <> "" Then
                            c.Text = f
                        End If
                    End If
                Next c
            Case LCase("Ukrainian")
                LanguageBD(356) = "Перевірка наявність оновлень. Будь ласка, почекайте…"
                LanguageBD(357) = "Доступна нова версія!"
                LanguageBD(358) = "Доступні нові компоненти!"
                LanguageBD(359) = "Оновлення не виявлено!"
                LanguageBD(360) = "Завантаження оновлення. Будь ласка, почекайте..."
                LanguageBD(361) = "Помилка. Будь ласка, спробуйте пізніше."
                LanguageBD(362) = "Поточна версія:"
                LanguageBD(363) = "Остання версія:"
                LanguageBD(364) = "Що нового?"
                LanguageBD(365) = "Доступні нові компоненти програми. Більш детальна інформація на вкладці ""Список завантажуваних файлів"""
                LanguageBD(366) = "Список завантажуваних файлів"
                LanguageBD(367) = "Файл"
                LanguageBD(368) = "Опис"
                LanguageBD(369) = "Оновити зараз"
                LanguageBD(370) = "Застосувати зараз"
                LanguageBD(371) = "Завантажити інсталяційний файл (EXE-файл)"
                LanguageBD(372) = "Завантажити портативну версію (ZIP-архів)"
                LanguageBD(373) = "Відвідати веб-сайт для завантаження нової версії"
                LanguageBD(374) = "Оновлення програми"
                LanguageBD(375) = "Оновлення завершено!"
                LanguageBD(376) = "Завантажено"
                LanguageBD(377) = "з"
                LanguageBD(378) = "Всі файли"
                LanguageBD(379) = "Виберіть папку для збереження файлу"
                LanguageBD(380) = "Помилка підключення. Перевірте доступ до Інтернету!"
                LanguageBD(381) = "Невідомо"
                LanguageBD(382) = "Перевірка…"
                LanguageBD(383) = "Завантаження завершено!"
                LanguageBD(384) = "Перевірка оновлень:"
                LanguageBD(385) = "Перевірка нової версії програми при запуску"
                LanguageBD(386) = "Перевірка нових компонентів при запуску (Наприклад, файли перекладу)."
                LanguageBD(387) = "Перевірити оновлення"
                LanguageBD(388) = "Підготовка до завантаження. Зачекайте..."
                Dim c As Control
                For Each c In EnumerateAllControlsOnAForm(Me)
                    If c.Tag <> "" Then
                        f = LanguageBD(c.Tag)
                        If Trim(f) <> "" Then
                            c.Text = f
                        End If
                    End If
                Next c
            Case Else
                ' The INI keys are the indices as text, "356" to "388". A missing or blank key
                ' keeps the earlier value.
                For i = 356 To 388
                    f = sGetINI(LangPath & "\" & CurLang, "UPDATE", (i).ToString, "")
                    If Trim(f) <> "" Then
                        LanguageBD(i) = f
                    End If
                Next i

                Dim c As Control

                For Each c In EnumerateAllControlsOnAForm(Me)
                    If c.Tag <> "" Then
                        If Trim(LanguageBD(Val(c.Tag))) <> "" Then
                            c.Text = LanguageBD(Val(c.Tag))
                        End If
                    End If
                Next c
        End Select
    End Sub
    ''' <summary>
    ''' Creates the Lib, Language and User Data folders when they are missing, reads the language
    ''' setting, then calls SetLanguage.
    ''' </summary>
    Sub GetSeting()
        Dim CurLangx As String

        If InitFileEX(AppPath() & "Lib") = False Then

            My.Computer.FileSystem.CreateDirectory(AppPath() & "Lib")

        End If

        If InitFileEX(AppPath() & "Language") = False Then

            My.Computer.FileSystem.CreateDirectory(AppPath() & "Language")

        End If

        If InitFileEX(AppPath() & "User Data") = False Then

            My.Computer.FileSystem.CreateDirectory(AppPath() & "User Data")

        End If
        CurLangx = sGetINI(AppPath() & ConfPatch, "Update", "Language", "English [Default]")
        ' Each Replace returns the whole value lowercased, with the match substituted. For
        ' example, "Ukraine (Default)" becomes "Ukrainian".
        CurLangx = Replace(LCase(CurLangx), LCase("Ukraine (Default)"), "Ukrainian")
        CurLangx = Replace(LCase(CurLangx), LCase("English"), "English [Default]")
        ' A matching ".vlng" file in the Language folder wins, and CurLang keeps its extension so
        ' that SetLanguage can read it as an INI file. Otherwise the built-in Ukrainian or English
        ' table is used.
        If InitFileEX(LangPath & "\" & CurLangx & ".vlng") Then
            CurLang = CurLangx & ".vlng"
        Else
            If LCase(CurLangx) = LCase("Ukrainian") Then
                CurLang = "Ukrainian"
            Else
                CurLang = "English [Default]"
            End If
        End If

        Call SetLanguage()

    End Sub
    ''' <summary>
    ''' Form13_Load set the opacity to 0. Here the window stays hidden in automatic mode, and full
    ''' opacity is restored.
    ''' </summary>
    Private Sub Form13_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        If START_AUTO = 1 Then
            Me.Visible = False
        End If
        Me.Opacity = 100
    End Sub
    Private Sub LinkLabel6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkLabel6.Click
        ' The dialog is disposed after it closes.
        Form2.ShowDialog(Me)
        Form2.Dispose()
    End Sub

    ''' <summary>
    ''' Delegate signatures used with Me.Invoke to run ChangeTexts, CheckComplete1 and
    ''' DownloadComplete on the UI thread from the worker threads.
    ''' </summary>
    Public Delegate Sub ChangeTextControl(ByVal length As Long, ByVal position As Integer, ByVal percent As Integer, ByVal speed As Double)
    Public Delegate Sub CheckCompleteCtr(ByVal CurVers As String, ByVal lastVers As String, ByVal Wnews As String, ByVal ListNewFile As String, ByVal NeedUpdate As Integer)
    Public Delegate Sub DownloadCompleteCtr(ByVal cancelled As Boolean)

End Class
