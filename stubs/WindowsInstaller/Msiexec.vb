' Stand-in for Windows Installer's msiexec, which this machine lacks; stubs/msiexec runs it under
' Mono. It records the command line it got, appending it to msiexec.log in the working folder,
' and exits 0.
Module Msiexec

    Sub Main(args As String())
        IO.File.AppendAllText("msiexec.log", String.Join(" ", args) & Environment.NewLine)
    End Sub

End Module
