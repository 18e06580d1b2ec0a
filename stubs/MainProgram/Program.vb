' Stand-in for "Calvara Registry Fix.exe", the suite's main program, which this repository does not
' hold. Update.exe shows its version and starts it after "Apply Now". On start it appends its
' command line to "started.log" beside itself and ends.
Module Program
    Sub Main()
        IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "started.log"), Environment.CommandLine & vbCrLf)
    End Sub
End Module
