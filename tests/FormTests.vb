Imports System.IO
Imports Xunit

''' <summary>
''' Each test gets its Form1 from Harness.Start and fires private handlers by reflection through
''' Handler, so no timer has to elapse; all tests share VARS and the run folder, which is why the
''' assembly turns off parallel runs.
''' </summary>
Public Class FormTests

    <Fact>
    Sub getFilesMatchesEachPattern()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "killalot-j18")
        Directory.CreateDirectory(folder)
        For Each name As String In {"a.log", "b.dat", "c.txt"}
            File.WriteAllText(Path.Combine(folder, name), "")
        Next
        Using f As Form1 = Start()
            ' The mask holds two patterns split by a bar; one match is expected for each pattern,
            ' and c.txt matches neither.
            Dim found As String() = f.getFiles(folder, "*.log|*.dat", SearchOption.TopDirectoryOnly)
            Assert.Equal({"a.log", "b.dat"}, found.Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n))
        End Using
    End Sub

    <Fact>
    Sub StartMarksItselfCountsAndKeepsItsGuid()
        InRunFolder()
        ' With these three files gone, the asserts below see only what this Start writes, not what
        ' an earlier run left.
        File.Delete("c:\sonda\QOE.ini")
        File.Delete("c:\sonda\bin\begins.ini")
        File.Delete("firewall.rules")
        Dim starts As Integer = Counter("WG_START")
        Dim guid As String
        Using f As Form1 = Start()
            Assert.Equal("TRUE", VARS.StatusExe.GetString("BEGINS", "EXECUTEKILLALOT", ""))
            Assert.Equal(starts + 1, Counter("WG_START"))
            guid = VARS.INI.GetStringFrom("QOE", "QOE", "GUID", "")
            ' The GUID is expected as 36 characters of upper-case hex digits and hyphens.
            Assert.Matches("^[0-9A-F-]{36}$", guid)
            Assert.True(File.Exists("c:\sonda\bin\checklmi.cmd"))
            Dim rules As String() = File.ReadAllLines("firewall.rules")
            ' The trailing space keeps this rule from also matching the SmartAgentKillALot line;
            ' each name must appear exactly once.
            Assert.Single(rules, Function(r) r.StartsWith("name=SmartAgent "))
            Assert.Single(rules, Function(r) r.StartsWith("name=SmartAgentKillALot "))
        End Using
        ' A second start must reuse the GUID saved by the first instead of making a new one.
        Using f As Form1 = Start()
            Assert.Equal(guid, VARS.INI.GetStringFrom("QOE", "QOE", "GUID", ""))
        End Using
    End Sub

    <Fact>
    Sub ButtonTogglesStopServiceAndActivationReadsItBack()
        Using f As Form1 = Start()
            VARS.StatusExe.WriteString("BEGINS", "STOPSERVICE", "FALSE")
            Handler(f, "Form1_Activated")
            Assert.Equal("Stop KillALot Service", f.Button2.Text)
            Handler(f, "Button2_Click")
            Assert.Equal("TRUE", VARS.StatusExe.GetString("BEGINS", "STOPSERVICE", ""))
            Assert.Equal("Start KillALot Service", f.Button2.Text)
            Handler(f, "Button2_Click")
            Assert.Equal("FALSE", VARS.StatusExe.GetString("BEGINS", "STOPSERVICE", ""))
            Assert.Equal("Stop KillALot Service", f.Button2.Text)
            ' The flag is changed without the button, so the next assert shows that activation
            ' reads it back instead of keeping the button's own text.
            VARS.StatusExe.WriteString("BEGINS", "STOPSERVICE", "TRUE")
            Handler(f, "Form1_Activated")
            Assert.Equal("Start KillALot Service", f.Button2.Text)
        End Using
    End Sub

    <Fact>
    Sub CloseMarksItselfEndedAndReleasesSnmp()
        ' No Using block here: Button1_Click is expected to dispose the form itself.
        Dim f As Form1 = Start()
        Handler(f, "Button1_Click")
        Assert.True(f.IsDisposed)
        Assert.Equal("FALSE", VARS.StatusExe.GetString("BEGINS", "EXECUTEKILLALOT", ""))
        Assert.Equal("TRUE", VARS.StatusExe.GetString("BEGINS", "BEGINKILLALOT", ""))
        ' Closing must clear VARS.SNMP; the SNMP test sends to UDP 1161 with community public, so
        ' an agent with these values is made again.
        Assert.Null(VARS.SNMP)
        VARS.SNMP = New SNMPv2.BSWSNMPv2C(1161, "public", "c:\sonda\log.log") ' as VARS makes it, for the next tests
    End Sub

    <Fact>
    Sub TrayClickShowsTheWindowAndTimer2HidesIt()
        Using f As Form1 = Start()
            Handler(f, "NotifyIcon1_Click")
            Assert.True(f.TopLevel)
            Assert.Equal(357, f.Width)
            Assert.True(f.Timer2.Enabled)
            Handler(f, "Timer2_Tick")
            Assert.False(f.TopLevel)
            Assert.False(f.Timer2.Enabled)
        End Using
    End Sub

    <Fact>
    Sub VncStartsInViewModeOn5959WithRegistrationRefused()
        InRunFolder()
        ' Deleted first, so the log holds only the calls made while this form starts.
        File.Delete("vncwraplib.log")
        Using f As Form1 = Start()
            Dim calls As String() = File.ReadAllLines("vncwraplib.log")
            Assert.Contains("CheckRegistration user=licensee@vendor.example refused", calls)
            Assert.Contains(calls, Function(c) c.StartsWith("HttpTunnelConfiguration enable=0 "))
            Assert.Contains("StartServer port=5959 viewMode=1 started", calls)
        End Using
    End Sub

    <Fact>
    Sub SnmpAnswersTheHostOfTheHostIniForItsCommunityOnly()
        InRunFolder()
        VARS.INI.WriteString("MAIN", "HOST", "probe-j13")
        Using f As Form1 = Start()
            Using udp As New Net.Sockets.UdpClient()
                udp.Client.ReceiveTimeout = 3000
                Dim peer As New Net.IPEndPoint(Net.IPAddress.Loopback, 1161)
                ' 43 is the whole request: 7 header bytes, the six-letter community and 30 PDU
                ' bytes, which is why both communities tried here have six letters.
                udp.Send(SysNameRequest("public"), 43, peer)
                Dim answer As String = Text.Encoding.ASCII.GetString(udp.Receive(peer))
                ' The sysName binding ends the reply, so it ends with OCTET STRING tag 4, length 9
                ' and the nine letters of probe-j13.
                Assert.EndsWith(Chr(4) & Chr(9) & "probe-j13", answer)
                udp.Client.ReceiveTimeout = 1000
                udp.Send(SysNameRequest("secret"), 43, peer)
                ' A wrong community gets no reply, so Receive waits out the one-second timeout and
                ' throws.
                Assert.Throws(Of Net.Sockets.SocketException)(Function() udp.Receive(peer))
            End Using
        End Using
    End Sub

    ' SNMPv2c GetRequest for sysName.0 (1.3.6.1.2.1.1.5.0) with a six-letter community.
    Private Function SysNameRequest(ByVal community As String) As Byte()
        ' SEQUENCE of 41 content bytes (3 for version 1, which is SNMPv2c, 8 for the community, 30
        ' for the PDU), then the version INTEGER and the community's OCTET STRING header.
        Dim head As Byte() = {&H30, 41, 2, 1, 1, 4, 6}
        ' GetRequest (A0) of 28 bytes: request-id 7, error-status and error-index 0, then one
        ' binding of OID 1.3.6.1.2.1.1.5.0 (its first byte 2B is 1*40+3) with a NULL value.
        Dim pdu As Byte() = {&HA0, 28, 2, 4, 0, 0, 0, 7, 2, 1, 0, 2, 1, 0, &H30, 14, &H30, 12,
                             6, 8, &H2B, 6, 1, 2, 1, 1, 5, 0, 5, 0}
        Return head.Concat(Text.Encoding.ASCII.GetBytes(community)).Concat(pdu).ToArray()
    End Function

    <Fact>
    Sub PostInstallRunsOnceAtStart()
        InRunFolder()
        File.Delete(VARS.PostInstall.FileName)
        File.Delete(VARS.Runme)
        Using f As Form1 = Start()
            Assert.True(File.Exists(VARS.Runme))
            ' After the start, NUMEXE is expected to be 0 and EXECUTE FALSE, so the later call of
            ' PostInstallWG must not create Runme again.
            Assert.Equal("0", VARS.PostInstall.GetString("POSTINSTALL", "NUMEXE", ""))
            Assert.Equal("FALSE", VARS.PostInstall.GetString("POSTINSTALL", "EXECUTE", ""))
            File.Delete(VARS.Runme)
            Handler(f, "PostInstallWG")
            Assert.False(File.Exists(VARS.Runme))
        End Using
    End Sub

End Class
