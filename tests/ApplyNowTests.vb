Imports System.IO
Imports Xunit

Public Class ApplyNowTests
    <Fact>
    Sub ApplyNowStartsTheMainProgramAndEndsTheUpdater()
        ForgetSettings()
        LocalFile("Lib\old.dll", "old")
        LocalFile("started.log", Nothing)
        Publish("3.6.0", "News", {("Lib\old.dll", "changed"), ("Config.set", "c"), ("Uninstall.exe", "u")})
        Using updater = StartUpdater("", UseServer())
            Try
                Dim window = ""
                Assert.True(Eventually(Function()
                                           window = XDoTool("search --onlyvisible --name ""Update Software""").Split(ChrW(10)).First()
                                           Return window <> ""
                                       End Function))
                LocalFile("Calvara Registry Fix.exe.old", "left over")
                ' A user's clicks where the window shows "Update Now" once the check has ended, then
                ' "Apply Now" once the download is complete.
                Assert.True(Eventually(Function()
                                           XDoTool("mousemove --window " & window & " 341 369 click 1")
                                           Return File.ReadAllText(Folder() & "Lib/old.dll") = "changed"
                                       End Function), "Update Now")
                Assert.True(Eventually(Function()
                                           XDoTool("mousemove --window " & window & " 346 151 click 1")
                                           Return updater.HasExited
                                       End Function), "Apply Now")
            Finally
                If Not updater.HasExited Then updater.Kill()
            End Try
        End Using
        Assert.Contains("Calvara Registry Fix.exe", File.ReadAllText(Folder() & "started.log"))
        Assert.False(File.Exists(Folder() & "Calvara Registry Fix.exe.old"))
    End Sub
End Class
