Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Windows.Forms
Imports WindowsApplication1
Imports Xunit

''' <summary>
''' These tests drive the window's downloads and check the files they leave behind. They cover the
''' components fetched by Update Now, the installer and zip saved through the Save dialog, and what
''' remains when a component fails or the window closes midway. Each test opens the window and waits
''' for the check, then queues a link's click on the forms' thread without waiting. It then reads
''' the outcome from Label1. The constructor resets the settings and local components and sends
''' requests to the server.
''' </summary>
Public Class DownloadTests
    ''' <summary>
    ''' These are the texts Label1 ends on after a download succeeds or fails.
    ''' </summary>
    Private Const Complete = "Update Complete!", Failed = "Error. Please try again later."

    Sub New()
        ForgetSettings()
        LocalFile("Lib\old.dll", "old")
        LocalFile("Lib\new.dll", Nothing)
        UseServer()
    End Sub

    ''' <summary>Opens the window and waits for its check, then clicks one of its links.</summary>
    Private Function CheckThenClick(link As Func(Of Form13, LinkLabel)) As Form13
        Dim form = OpenUpdater()
        WaitForCheck(form)
        ' The click is queued without waiting, because its handler may open a dialog that holds
        ' the forms' thread until it is answered.
        OnUiLater(Sub() ClickLink(link(form)))
        Return form
    End Function

    Private Function Says(form As Form13, text As String) As Boolean
        ' This polls on the forms' thread for up to 20 seconds and gives False if the text never
        ' appears.
        Return WaitFor(Function() form.Label1.Text = text)
    End Function

    <Fact>
    Sub UpdateNowFetchesEveryListedFile()
        ' More than 21.5 MB in one run, past where the progress in percent once overflowed.
        Dim large = New String("n"c, 22000000)
        Publish("3.6.0", "News", {("Lib\old.dll", "changed"), ("Lib\new.dll", large), ("Config.set", "c")})
        Dim form = CheckThenClick(Function(f) f.LinkLabel1)
        Try
            Assert.True(Says(form, Complete))
            Assert.Equal("changed", File.ReadAllText(Folder() & "Lib/old.dll"))
            Assert.True(File.ReadAllText(Folder() & "Lib/new.dll") = large, "the large file arrives whole")
            ' The .old copy that a download keeps while it runs is gone once the download
            ' completes.
            Assert.False(File.Exists(Folder() & "Lib/old.dll.old"))
            Assert.True(OnUi(Function() form.LinkLabel5.Visible), "Apply Now")
        Finally
            CloseUpdater(form)
        End Try
    End Sub

    ''' <summary>
    ''' A server on this machine's loopback that answers every request with the start of a larger
    ''' file and then closes the connection, as a dropped connection does.
    ''' </summary>
    Private Function DroppingServer() As WebProxy
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Task.Run(Sub()
                     Do
                         Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                             ' The request is read once, up to 4096 bytes, and never parsed, so
                             ' every request gets the same answer.
                             stream.Read(New Byte(4095) {}, 0, 4096)
                             ' The header promises 100000 bytes but only the 7 bytes of "partial"
                             ' follow, and then the socket closes, so the client finds the body
                             ' cut short.
                             Dim answer = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 100000" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & "partial")
                             stream.Write(answer, 0, answer.Length)
                         End Using
                     Loop
                 End Sub)
        ' Port 0 lets the system pick a free port. Used as the proxy, this server receives every
        ' URL.
        Return New WebProxy("http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port)
    End Function

    <Fact>
    Sub AComponentThatFailsKeepsTheOldFileAndSaysSo()
        Dim dropping = DroppingServer()
        ' The server lacks the component, the connection drops midway, or the component's folder is not here.
        For Each failure In {"lacks", "drops", "no folder"}
            LocalFile("Lib\old.dll", "old")
            LocalFile("Lib\old.dll.old", Nothing)
            Publish("3.5.0", "", {(If(failure = "no folder", "Plugins\new.dll", "Lib\old.dll"), "changed"), ("Config.set", "c"), ("Uninstall.exe", "u")})
            ' The file is removed after publishing, so the server answers 404 for this component
            ' alone.
            If failure = "lacks" Then File.Delete(Folder() & "site/www.softupdates.example/download/UPD/Lib/old.dll.update")
            Dim form = OpenUpdater()
            Try
                WaitForCheck(form)
                ' The proxy is switched only after the check, so the check itself still reaches
                ' the working server.
                If failure = "drops" Then WebRequest.DefaultWebProxy = dropping
                OnUiLater(Sub() ClickLink(form.LinkLabel1))
                Assert.True(Says(form, Failed), failure)
                ' In every case the local file keeps its old content and no .old copy is left
                ' behind.
                Assert.Equal("old", File.ReadAllText(Folder() & "Lib/old.dll"))
                Assert.False(File.Exists(Folder() & "Lib/old.dll.old"), failure)
            Finally
                CloseUpdater(form)
                ' This restores the proxy that the "drops" case replaced, before the next case
                ' runs.
                UseServer()
            End Try
        Next
    End Sub

    ''' <summary>Answers the Save dialog as a user does: types the file name and presses Save.</summary>
    Private Sub SaveAs(proposed As String, target As String)
        ' The dialog is found as the only visible form other than the updater window.
        Assert.True(WaitFor(Function() Application.OpenForms.Cast(Of Form).Any(Function(f) f.Visible AndAlso TypeOf f IsNot Form13)))
        OnUi(Sub()
                 Dim dialog = EnumerateAllControlsOnAForm(Application.OpenForms.Cast(Of Form).First(Function(f) f.Visible AndAlso TypeOf f IsNot Form13)).Cast(Of Control)
                 ' The file-name box is found by the name the dialog proposes, and the full target
                 ' path is typed in its place.
                 dialog.First(Function(c) TypeOf c Is ComboBox AndAlso c.Text = proposed).Text = target
                 CType(dialog.First(Function(c) TypeOf c Is Button AndAlso c.Text = "Save"), Button).PerformClick()
             End Sub)
    End Sub

    <Fact>
    Sub TheInstallerAndThePortableZipAreSavedWhereTheUserChose()
        Dim site = Folder() & "site/www.softupdates.example/Download/"
        Directory.CreateDirectory(site)
        ' The test starts from an empty Saved folder, so any file found there comes from this run.
        If Directory.Exists(Folder() & "Saved") Then Directory.Delete(Folder() & "Saved", True)
        Directory.CreateDirectory(Folder() & "Saved")
        Dim zip As Func(Of Form13, LinkLabel) = Function(f) f.LinkLabel4
        Dim installer As Func(Of Form13, LinkLabel) = Function(f) f.LinkLabel2
        ' In one window, as a user retries: Served Nothing, the server lacks the file, so the download
        ' fails and leaves none; the same download then succeeds.
        Dim form = OpenUpdater()
        Try
            WaitForCheck(form)
            For Each download In {(Link:=zip, Name:="Calvara Registry Fix.zip", Served:="zip"),
                                  (Link:=installer, Name:="Calvara Registry Fix Setup.exe", Served:=CStr(Nothing)),
                                  (Link:=installer, Name:="Calvara Registry Fix Setup.exe", Served:="setup")}
                Dim target = Folder() & "Saved/" & download.Name
                ' A Nothing entry deletes the file on the server, so that download gets a 404.
                If download.Served Is Nothing Then File.Delete(site & download.Name) Else File.WriteAllText(site & download.Name, download.Served)
                OnUiLater(Sub() ClickLink(download.Link(form)))
                SaveAs(download.Name, target)
                Assert.True(Says(form, If(download.Served Is Nothing, Failed, "Download is complete!")), download.Name)
                If download.Served Is Nothing Then Assert.False(File.Exists(target)) Else Assert.Equal(download.Served, File.ReadAllText(target))
            Next
        Finally
            CloseUpdater(form)
        End Try
    End Sub

    <Fact>
    Sub ClosingDuringADownloadPutsTheOldFileBack()
        ' The content is 40 million bytes, so the download is still running when the window is
        ' closed.
        Publish("3.5.0", "", {("Lib\old.dll", New String("x"c, 40000000)), ("Config.set", "c"), ("Uninstall.exe", "u")})
        Dim form = CheckThenClick(Function(f) f.LinkLabel1)
        Try
            ' Progress on Label1 plus an existing .old copy shows the download is underway and the
            ' old file has been moved aside.
            Assert.True(WaitFor(Function() form.Label1.Text.StartsWith("Downloaded") AndAlso File.Exists(Folder() & "Lib/old.dll.old")))
        Finally
            CloseUpdater(form)
        End Try
        Assert.Equal("old", File.ReadAllText(Folder() & "Lib/old.dll"))
        Assert.False(File.Exists(Folder() & "Lib/old.dll.old"))
    End Sub
End Class
