Imports System.IO
Imports Xunit

Public Class WindowTests
    <Fact>
    Sub OpeningShowsTheMainProgramsVersionAndTidiesTheFolder()
        ForgetSettings()
        ' Plants a leftover .exe.old file and a Language subfolder before opening, so the last two
        ' assertions can show that opening removed both.
        File.WriteAllText(Folder() & "Calvara Registry Fix.exe.old", "")
        Directory.CreateDirectory(Folder() & "Language/Calvara Registry Fix")
        Dim form = OpenUpdater()
        Try
            Assert.Equal("Current version: 3.5.0", OnUi(Function() form.Label4.Text))
            Assert.Equal("Software Update", OnUi(Function() form.Label3.Text))
            For Each d In {"Lib", "Language", "User Data"}
                ' Passing the folder name as the message identifies which of the three folders is
                ' missing when this fails.
                Assert.True(Directory.Exists(Folder() & d), d)
            Next
            Assert.False(File.Exists(Folder() & "Calvara Registry Fix.exe.old"))
            Assert.False(Directory.Exists(Folder() & "Language/Calvara Registry Fix"))
        Finally
            ' Runs even when an assertion throws.
            CloseUpdater(form)
        End Try
    End Sub
End Class
