Imports System.IO
Imports Xunit

Public Class ApplyNowTests
    <Fact>
    Sub ApplyNowStartsTheMainProgramAndEndsTheUpdater()
        Dim built = File.ReadAllBytes(Folder() & "Update.exe")
        Try
            ForgetSettings()
            LocalFile("Lib\old.dll", "old")
            LocalFile("started.log", Nothing)
            ' Where the window shows the text of "Update Now" and "Apply Now", right of their images: the
            ' same form laid out in this process, with the same fonts.
            Dim form = OpenUpdater()
            Dim links = OnUi(Function() {form.LinkLabel1, form.LinkLabel5}.Select(Function(l) (l.Right - l.Width \ 4) & " " & (l.Top + l.Height \ 2)).ToArray())
            CloseUpdater(form)
            Publish("3.6.0", "News", {("Update.exe", "new updater"), ("Lib\old.dll", "changed"), ("Config.set", "c"), ("Uninstall.exe", "u")})
            Using updater = StartUpdater("", UseServer())
                Try
                    Dim window = ""
                    Assert.True(Eventually(Function()
                                               window = UpdaterWindow()
                                               Return window <> ""
                                           End Function))
                    LocalFile("Calvara Registry Fix.exe.old", "left over")
                    ' A user's clicks on "Update Now" once the check has ended, then on "Apply Now" once the
                    ' download is complete.
                    Assert.True(Eventually(Function()
                                               XDoTool("mousemove --window " & window & " " & links(0) & " click 1")
                                               Return File.ReadAllText(Folder() & "Lib/old.dll") = "changed"
                                           End Function), "Update Now")
                    Assert.True(Eventually(Function()
                                               XDoTool("mousemove --window " & window & " " & links(1) & " click 1")
                                               Return updater.HasExited
                                           End Function), "Apply Now")
                Finally
                    If Not updater.HasExited Then updater.Kill()
                End Try
            End Using
            ' The main program, started as the updater ends, writes its log a moment later.
            Assert.True(Eventually(Function() File.Exists(Folder() & "started.log") AndAlso File.ReadAllText(Folder() & "started.log").Contains("Calvara Registry Fix.exe")), "main program started")
            Assert.False(File.Exists(Folder() & "Calvara Registry Fix.exe.old"))
            Assert.Equal("new updater", File.ReadAllText(Folder() & "Update.exe"))
        Finally
            File.WriteAllBytes(Folder() & "Update.exe", built)
        End Try
        Assert.Equal(built, File.ReadAllBytes(Folder() & "Update.exe.old"))
        ' The next start of the updater removes its old copy.
        CloseUpdater(OpenUpdater())
        Assert.False(File.Exists(Folder() & "Update.exe.old"))
    End Sub
End Class
