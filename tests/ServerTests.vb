Imports System.IO
Imports Xunit

Public Class ServerTests

    <Fact>
    Sub KeepAliveCountsEachServerAndKeepsTheOneThatAnswered()
        InRunFolder()
        ' SERVER1 is expected to answer and SERVER2 to fail, while SERVER starts out on the
        ' failing address.
        VARS.INI.WriteStringTo("QOE", "QOE", "SERVER1", "http://SERVER1")
        VARS.INI.WriteStringTo("QOE", "QOE", "SERVER2", "http://localhost:1") ' nothing listens there
        VARS.INI.WriteStringTo("QOE", "QOE", "SERVER", "http://localhost:1")
        Using f As Form1 = Start()
            Dim ok As Integer = Counter("WG_KEEP_ALIVE_OK")
            Dim errors As Integer = Counter("WG_KEEPALIVE_ERROR")
            Handler(f, "KeepAlive_Tick")
            ' One tick tries both servers: one success and one error are counted, and the one that
            ' answered becomes SERVER.
            Assert.Equal(ok + 1, Counter("WG_KEEP_ALIVE_OK"))
            Assert.Equal(errors + 1, Counter("WG_KEEPALIVE_ERROR"))
            Assert.Equal("http://SERVER1", VARS.INI.GetStringFrom("QOE", "QOE", "SERVER", ""))
            ' The monitor server appends each keepalive query, so the last line comes from this
            ' tick.
            Dim query As String = File.ReadAllLines(Path.Combine("monitor", "keepalive.log")).Last()
            Assert.Contains("&GUID=" & f.APPGUID & "&", query)
            Assert.EndsWith("&host=" & Net.Dns.GetHostName(), query)
        End Using
    End Sub

    <Fact>
    Sub TrafficReportStartsAtTheServersMinuteAndWritesFromItsSecondTick()
        Using f As Form1 = Start()
            VARS.INI.WriteString("BTS", "BTS_1_RESULT_CBI", "BTS_IN")
            VARS.INI.WriteString("BTS", "BTS_1_RESULT_CBO", "BTS_OUT")
            ' Old reports are deleted, so Single below finds only this test's file.
            For Each old As String In f.getFiles(".", "c:\sonda\POST\*.dat", SearchOption.TopDirectoryOnly)
                File.Delete(old)
            Next
            ' Stopped first, so the Enabled check shows that initSync started it.
            f.SendBytesRecived.Stop()
            Dim minute As Integer = Now.Minute
            Handler(f, "initSync")
            Assert.True(f.SendBytesRecived.Enabled)
            ' The interval runs to the next full hour from the server's minutes: at minute 25 it
            ' is 35*60000 = 2100000 ms; the other two values cover the clock turning over before
            ' the server reads it, 3600000 when minute 59 becomes 0.
            Assert.Contains(f.SendBytesRecived.Interval, {(60 - minute) * 60000, (59 - minute) * 60000, 3600000})
            Handler(f, "SendBytesRecived_Tick")
            ' The first tick writes no report; the second writes one, with BTS_IN on its first
            ' line and BTS_OUT on the next.
            Assert.Empty(f.getFiles(".", "c:\sonda\POST\*.dat", SearchOption.TopDirectoryOnly))
            Handler(f, "SendBytesRecived_Tick")
            Dim report As String() = File.ReadAllLines(f.getFiles(".", "c:\sonda\POST\*.dat", SearchOption.TopDirectoryOnly).Single())
            Assert.StartsWith("u=", report(0))
            Assert.Contains("&GUID=" & f.APPGUID & "&HOST=" & Net.Dns.GetHostName() & "&", report(0))
            Assert.Matches("&data=BTS_IN \d+$", report(0))
            Assert.Matches("^BTS_OUT \d+$", report(1))
        End Using
    End Sub

    <Fact>
    Sub GetIniFileSavesTheServedIniWithCrlfAndWantsALicence()
        InRunFolder()
        Dim host As String = Net.Dns.GetHostName()
        File.WriteAllText(Path.Combine("monitor", "ini", host & ".ini"), "[MAIN]" & vbLf & "HOST=served-j16" & vbLf)
        VARS.ServerSEC = "http://server.example"
        VARS.INI.Discover()
        ' GetIniFile is expected to return False yet still save the served file, with its LF line
        ' ends turned into CRLF.
        Assert.False(VARS.INI.GetIniFile(host))
        Assert.StartsWith("[MAIN]" & vbCrLf & "HOST=served-j16" & vbCrLf, File.ReadAllText("c:\sonda\" & host & ".ini"))
        Assert.Equal("served-j16", VARS.INI.GetString("MAIN", "HOST", ""))
        ' Removed so that later starts are not served this INI.
        File.Delete(Path.Combine("monitor", "ini", host & ".ini"))
    End Sub

End Class
