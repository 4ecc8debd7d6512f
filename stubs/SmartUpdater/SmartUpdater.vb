' Stand-in for SmartUpdater.exe: records the command it was given in SmartUpdater.command beside
' itself, then runs until it is killed. Its build bundles it with Mono into native/SmartUpdater.exe,
' so that the process is named SmartUpdater, as the library looks for it.
Module SmartUpdater
    Sub Main(args As String())
        Dim folder As String = IO.Path.GetDirectoryName(Diagnostics.Process.GetCurrentProcess().MainModule.FileName)
        IO.File.WriteAllText(IO.Path.Combine(folder, "SmartUpdater.command"), String.Join(" ", args))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
