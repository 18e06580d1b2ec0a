Imports System.IO
Imports System.Text
Imports WindowsApplication1
Imports Xunit

''' <summary>
''' This test exercises the program's profile functions on a fresh file. It covers the default
''' returned for a missing file or key, and the matching of sections and keys regardless of case. It
''' also covers a line break in a value read back as two spaces, and a file written as UTF-16LE with
''' its byte-order mark.
''' </summary>
Public Class IniworkTests
    <Fact>
    Sub ProfileRules()
        Dim file = Folder() & "rules.set"
        LocalFile("rules.set", Nothing)
        Assert.Equal("none", sGetINI(file, "Update", "Language", "none"))
        writeINI(file, "Update", "Language", "two" & vbCrLf & "lines")
        writeINI(file, "Update", "Check", "1")
        writeINI(file, "Schedule", "Language", "English")
        Assert.Equal("two  lines", sGetINI(file, "update", "LANGUAGE", "none"))
        Assert.Equal("none", sGetINI(file, "Update", "Missing", "none"))
        writeINI(file, "UPDATE", "language", "Українська")
        Assert.Equal("Українська", sGetINI(file, "Update", "Language", "none"))
        Assert.Equal("1", sGetINI(file, "Update", "Check", "none"))
        Assert.Equal("English", sGetINI(file, "Schedule", "Language", "none"))
        Dim bytes = IO.File.ReadAllBytes(file)
        Assert.Equal({&HFF, &HFE}, bytes.Take(2).Select(Function(b) CInt(b)))
        ' Rewriting a key keeps its place and its section's first spelling, but the key takes the
        ' spelling of its last write.
        Assert.Equal("[Update]|language=Українська|Check=1|[Schedule]|Language=English|",
                     Encoding.Unicode.GetString(bytes, 2, bytes.Length - 2).Replace(vbCrLf, "|"))
    End Sub
End Class
