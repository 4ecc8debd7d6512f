Imports System.Threading

Public Class UpdaterTests

    ''' <summary>
    ''' A fresh subclass instance is used, so the test does not depend on any ProgramPath another
    ''' test set on the shared Instance().
    ''' </summary>
    Private Class NewUpdaterInfo
        Inherits SmartUpdaterInfo
    End Class

    <Fact>
    Public Sub ProgramCommandNamesThisProgramAndItsPath()
        Dim info As New NewUpdaterInfo
        ' With no ProgramPath set, the command names the running executable.
        Assert.Equal("ProgramName=SmartIMSSocket;ProgramVersion=2012.1;ProgramBuild=0001;ProgramPath=" & Windows.Forms.Application.ExecutablePath, info.getProgramCommand())
        info.ProgramPath = "C:\App\App.exe"
        Assert.Equal("ProgramName=SmartIMSSocket;ProgramVersion=2012.1;ProgramBuild=0001;ProgramPath=C:\App\App.exe", info.getProgramCommand())
    End Sub

    ''' <summary>Puts the stand-in where the library starts it: C:\SmartUpdater, read as /SmartUpdater under MONO_IOMAP=all.</summary>
    <Fact>
    Public Sub OpenStartsOneUpdaterWithTheCommandAndKillEndsIt()
        Directory.CreateDirectory("/SmartUpdater")
        File.Copy("native/SmartUpdater.exe", "/SmartUpdater/SmartUpdater.exe", True)
        Dim commandFile = "/SmartUpdater/SmartUpdater.command"
        SmartUpdaterInfo.Instance().ProgramPath = "/opt/App.exe"
        ' The old command file is deleted, so the wait below can only succeed on a file this run
        ' writes.
        File.Delete(commandFile)

        SmartUpdaterInfo.OpenSmartUpdater()
        ' The second call must not start a second process, as Assert.Single checks below.
        SmartUpdaterInfo.OpenSmartUpdater()
        SpinWait.SpinUntil(Function() File.Exists(commandFile) AndAlso New FileInfo(commandFile).Length > 0, 10000)
        Assert.Equal(SmartUpdaterInfo.Instance().getProgramCommand(), File.ReadAllText(commandFile))
        Assert.Single(Process.GetProcessesByName("SmartUpdater"))

        SmartUpdaterInfo.KillSmartUpdater()
        ' After the kill, no process named SmartUpdater may remain.
        Assert.Empty(Process.GetProcessesByName("SmartUpdater"))
    End Sub

End Class
