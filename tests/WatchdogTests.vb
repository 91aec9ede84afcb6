Imports System.IO
Imports Xunit

Public Class WatchdogTests

    Const Hosts As String = "C:\Windows\System32\drivers\etc\hosts"

    <Fact>
    Sub Timer1EndsCrashDialogsAndCountsAMissingProbe()
        Using f As Form1 = Start()
            ' Sonda.exe first: its lower id ends the probe search before the killed WerFault.exe,
            ' which Mono can no longer name once it is gone.
            Dim sonda As Process = StartProcess("Sonda.exe")
            ' Timer1 is expected to end WerFault.exe, and while Sonda.exe runs, no agent start is
            ' counted.
            Dim werFault As Process = StartProcess("WerFault.exe")
            Dim agents As Integer = Counter("WG_START_AGENT")
            Handler(f, "Timer1_Tick")
            Assert.True(werFault.WaitForExit(5000))
            Assert.Equal(agents, Counter("WG_START_AGENT"))
            ' Once Sonda.exe is gone, the next tick counts one WG_START_AGENT.
            sonda.Kill()
            sonda.WaitForExit()
            Handler(f, "Timer1_Tick")
            Assert.Equal(agents + 1, Counter("WG_START_AGENT"))
        End Using
    End Sub

    ' A tick with no write in the watched folder since the last one kills the probe; a write spares it.
    Private Sub AssertWatchdog(ByVal tick As String, ByVal folder As String, ByVal written As Func(Of Boolean))
        Using f As Form1 = Start()
            ' The first tick sets the baseline; the write and WaitFor make sure the second tick
            ' sees activity since then.
            Handler(f, tick)
            Dim sonda As Process = StartProcess("Sonda.exe")
            File.WriteAllText(Path.Combine(folder, "probe.log"), Now.ToString())
            Assert.True(WaitFor(written))
            Dim quiet As Integer = Counter("WG_NO_LOG_ACTIVITY")
            Handler(f, tick)
            ' Still running after one second means the probe was spared.
            Assert.False(sonda.WaitForExit(1000))
            Assert.Equal(quiet, Counter("WG_NO_LOG_ACTIVITY"))
            ' There has been no write since the previous tick, so this one must kill the probe and
            ' count WG_NO_LOG_ACTIVITY once.
            Handler(f, tick)
            Assert.True(sonda.WaitForExit(5000))
            Assert.Equal(quiet + 1, Counter("WG_NO_LOG_ACTIVITY"))
        End Using
    End Sub

    <Fact>
    Sub KillTickKillsTheProbeWhenCSondaIsQuiet()
        ' The write in C:\sonda counts as seen once VARS.OK is true.
        AssertWatchdog("Kill_Tick", "C:\sonda", Function() VARS.OK)
    End Sub

    <Fact>
    Sub KillSondaTickKillsTheProbeWhenItsLogsAreQuiet()
        AssertWatchdog("KillSonda_Tick", "C:\sonda\LogSonda", Function() VARS.SONDA_OK)
    End Sub

    <Fact>
    Sub RebootMeRestartsAfterFiveFailedPingsAndAnAnswerResetsTheCount()
        Using f As Form1 = Start()
            File.Delete(Hosts)
            File.Delete("shutdown.log")
            File.Delete("services.state")
            ' With no hosts entry, every ping fails; reboot is set to 0 so the count starts fresh.
            VARS.reboot = 0
            Dim errors As Integer = Counter("WG_PING_ERROR")
            Dim reboots As Integer = Counter("WG_REBOOT_AGENT")
            For round As Integer = 1 To 4
                Handler(f, "RebootMe_Tick")
            Next
            Assert.Equal(errors + 4, Counter("WG_PING_ERROR"))
            Assert.Equal(reboots, Counter("WG_REBOOT_AGENT"))
            ' The fifth failed tick brings the reboot, while the first four only count ping
            ' errors.
            Handler(f, "RebootMe_Tick")
            Assert.Equal(reboots + 1, Counter("WG_REBOOT_AGENT"))
            ' The shutdown log may appear after the handler returns, so it is polled for up to
            ' five seconds.
            Assert.True(WaitFor(Function() File.Exists("shutdown.log")))
            Assert.Contains("shutdown /r /f /t 5", File.ReadAllText("shutdown.log"))
            Assert.Equal("WatchDogService STOPPED", File.ReadAllText("services.state").Trim())
            File.WriteAllText(Hosts, "127.0.0.1 www.yahoo.com" & vbLf)
            Handler(f, "RebootMe_Tick")
            ' A ping that answers leaves reboot at 1 and adds no ping error: five errors in six
            ' ticks.
            Assert.Equal(1, VARS.reboot)
            Assert.Equal(errors + 5, Counter("WG_PING_ERROR"))
            File.Delete(Hosts)
        End Using
    End Sub

    <Fact>
    Sub RestartLmiStopsLogMeInAndStartsItOnlyWhenAskedAndOnline()
        Using f As Form1 = Start()
            File.WriteAllText(Hosts, "127.0.0.1 www.yahoo.com" & vbLf)
            File.Delete("services.state")
            Dim restarts As Integer = Counter("WG_RESTART_LMI")
            VARS.INI.WriteString("MAIN", "LOGMEIN", "NO")
            Handler(f, "RestartLMI")
            ' With LOGMEIN set to NO, the service is stopped and the restart counted, but it is
            ' not started again.
            Assert.Equal("logmein STOPPED", File.ReadAllText("services.state").Trim())
            Assert.Equal(restarts + 1, Counter("WG_RESTART_LMI"))
            VARS.INI.WriteString("MAIN", "LOGMEIN", "YES")
            Environment.SetEnvironmentVariable("PING_INTERVAL", "0.2") ' the ping waits of 20 and 60 echoes, made short
            Handler(f, "RestartLMI")
            Environment.SetEnvironmentVariable("PING_INTERVAL", Nothing)
            ' With LOGMEIN set to YES and pings answering, the service ends up running.
            Assert.Equal("logmein RUNNING", File.ReadAllText("services.state").Trim())
            File.Delete(Hosts)
        End Using
    End Sub

End Class
