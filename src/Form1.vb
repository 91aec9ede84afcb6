Imports System.Diagnostics
Imports System.Net
Imports System.Text
Imports System.Collections.Generic
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Net.NetworkInformation
Imports System.Security.Principal
Imports Microsoft.VisualBasic

Public Class Form1


    Public APPGUID As String = ""

#Region "Bytes WG"
    Public syncInicial As Boolean = True
    Public U As Double = 0
    Public UTC As Double = 0
    Public SERIE As String = ""
    Public LastBytesIn As Long = 0
    Public LastBytesOut As Long = 0
    Dim Bin As Double = 0
    Dim Bout As Double = 0
    Dim ConsumedBytesIn As Long = 0
    Dim ConsumedBytesOut As Long = 0
    Public minuteLeftURL As String = "http://monitor.example/api/getMinuteHour"
#End Region

    Private Callback As ServerStatusCallback

#Region "RDP FUNCTIONS"
    Public Declare Function SystemParametersInfoSS Lib "user32" Alias "SystemParametersInfoA" (ByVal uAction As Integer, ByVal uParam As Integer, ByRef lpvParam As Integer, ByVal fuWinIni As Integer) As Integer
    Public Declare Function SwitchDesktop Lib "user32" (ByVal hDesktop As IntPtr) As Boolean
    Public Declare Function OpenDesktop Lib "user32" Alias "OpenDesktopA" (ByVal lpszDesktop As String, ByVal dwFlags As Integer, ByVal fInherit As Boolean, ByVal dwDesiredAccess As Integer) As IntPtr
    Public Declare Function CloseDesktop Lib "user32" (ByVal hDesktop As IntPtr) As Boolean

    Public Const DESKTOP_CREATEMENU As Long = 4
    Public Const DESKTOP_CREATEWINDOW As Long = 2
    Public Const DESKTOP_ENUMERATE As Long = 64
    Public Const DESKTOP_HOOKCONTROL As Long = 8
    Public Const DESKTOP_JOURNALPLAYBACK As Long = 32
    Public Const DESKTOP_JOURNALRECORD As Long = 16
    Public Const DESKTOP_READOBJECTS As Long = 1
    Public Const DESKTOP_WRITEOBJECTS As Long = 128
    Public Const DESKTOP_SWITCHDESKTOP As Long = 256

    Public Const SPI_SCREENSAVERRUNNING As Integer = 114

#End Region


#Region "NATIVE FUNCTIONS"
    Private Declare Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
#End Region

    Enum ServerStatus As Integer
        ServerStopped = 0
        ClientConnecting = 1
        ClientConnected = 2
        ClientDisconnected = 3
    End Enum
    Public Delegate Function ServerStatusCallback(ByVal nServerStatus As Integer) As Integer

#Region "VNC FUNCTIONS"
    <System.Runtime.InteropServices.DllImport("vncwraplib.dll", _
                                              CharSet:=System.Runtime.InteropServices.CharSet.Ansi, _
                                              CallingConvention:=System.Runtime.InteropServices.CallingConvention.Cdecl, _
                                              BestFitMapping:=False, ThrowOnUnmappableChar:=True)> _
    Public Shared Function StartServer(ByVal Password As String, ByVal Port As Integer, ByVal Callback As ServerStatusCallback, ByVal isViewMode As Boolean) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("vncwraplib.dll", _
                                             CallingConvention:=System.Runtime.InteropServices.CallingConvention.Cdecl, _
                                             BestFitMapping:=False, ThrowOnUnmappableChar:=True)> _
    Public Shared Function StopServer() As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("vncwraplib.dll", _
                                              CallingConvention:=System.Runtime.InteropServices.CallingConvention.Cdecl, _
                                              BestFitMapping:=False, ThrowOnUnmappableChar:=True)> _
    Public Shared Function DisconnectAllClients() As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("vncwraplib.dll", _
                                              CharSet:=System.Runtime.InteropServices.CharSet.Ansi, _
                                              CallingConvention:=System.Runtime.InteropServices.CallingConvention.Cdecl, _
                                              BestFitMapping:=False, ThrowOnUnmappableChar:=True)> _
    Public Shared Function CheckRegistration(ByVal UserName As String, ByVal Key As String) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("vncwraplib.dll", _
                                              CharSet:=System.Runtime.InteropServices.CharSet.Ansi, _
                                              CallingConvention:=System.Runtime.InteropServices.CallingConvention.Cdecl, _
                                              BestFitMapping:=False, ThrowOnUnmappableChar:=True)> _
    Public Shared Function HttpTunnelConfiguration(ByVal enable As Boolean, ByVal serverIp As String, ByVal serverPort As Integer, ByVal bypassInPort As Integer, ByVal bypassOutPort As Integer) As Integer
    End Function
#End Region

    Public Function OnServerStatusChange(ByVal nServerStatus As Integer) As Integer
        Dim status As ServerStatus = CType(nServerStatus, ServerStatus)
        Select Case status
            Case ServerStatus.ServerStopped

            Case ServerStatus.ClientConnecting
                Return 0

            Case ServerStatus.ClientConnected

            Case ServerStatus.ClientDisconnected

        End Select

        Return 0
    End Function

#Region "FORM EVENTs"
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

#End Region

    Public Function getFiles(ByVal SourceFolder As String, ByVal Filter As String, ByVal searchOption As System.IO.SearchOption) As String()
        Dim alFiles As New ArrayList
        Dim MultipleFilters() As String = Filter.Split("|")
        For Each FileFilter As String In MultipleFilters
            alFiles.AddRange(Directory.GetFiles(SourceFolder, FileFilter, searchOption))
        Next
        Return alFiles.ToArray(GetType(String))
    End Function

    Function SSRunning() As Boolean
        On Error Resume Next
        Dim RetVal As Long
        Dim RetPar As Long
        RetVal = SystemParametersInfoSS(SPI_SCREENSAVERRUNNING, 0, RetPar, 0)
        RetVal = SystemParametersInfoSS(SPI_SCREENSAVERRUNNING, RetPar, 0, 0)
        If Not RetPar = 0 Then
            SSRunning = True
        End If
    End Function

    Function isDesktopLocked() As Boolean
        isDesktopLocked = False
        Dim retval As Long
        Dim lErr As Long
        Dim hDesktop As IntPtr

        hDesktop = OpenDesktop("Default", 0, False, DESKTOP_SWITCHDESKTOP)
        If hDesktop = 0 Then
            Debug.Print("Error with OpenDesktop: " & Err.LastDllError)
        Else
            retval = SwitchDesktop(hDesktop)
            lErr = Err.LastDllError
            CloseDesktop(hDesktop)
            If retval = 0 Then
                If lErr = 0 Then
                    WriteLog("KILLALOT", "Desktop is locked. Rebooting")
                    isDesktopLocked = True
                Else
                    Debug.Print("Error with SwitchDesktop: " & Err.LastDllError)
                End If
            End If
        End If

    End Function


#Region " WRITE FUNCTIONS "

    Public Sub WriteLog(ByVal fnc As String, ByVal msg As String)
        Try
            Dim path As String = "c:\sonda\Log\log." & Now.Year.ToString() & Now.Month.ToString().PadLeft(2, "0") & Now.Day.ToString().PadLeft(2, "0") & ".log"
            Dim myStreamWriter As StreamWriter
            myStreamWriter = New StreamWriter(path, True)
            myStreamWriter.WriteLine(Now.ToString & ":" & fnc & "=" & msg)
            myStreamWriter.Close()
        Catch ex As Exception
        End Try
    End Sub

#End Region


    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim sondaExecuted As Boolean = False
        getBytes()
        For Each p As Process In Process.GetProcesses
            Application.DoEvents()
            If p.ProcessName.ToLower = "dw20" Or p.ProcessName.ToLower = "dw20.exe" Then
                Try
                    p.Kill()
                Catch ex As Exception
                End Try
            End If
            If p.ProcessName.ToLower = "werfault" Or p.ProcessName.ToLower = "werfault.exe" Then
                Try
                    p.Kill()
                Catch ex As Exception
                End Try
            End If
            Application.DoEvents()
        Next


        For Each P2 As Process In Process.GetProcesses
            Application.DoEvents()
            If P2.ProcessName.ToLower = "sonda" Or P2.ProcessName.ToLower = "sonda.exe" Then
                sondaExecuted = True
                Exit For
            End If
            Application.DoEvents()
        Next

        If Not sondaExecuted Then
            Try
                Dim parameters As String() = System.Environment.GetCommandLineArgs()
                If parameters.Length >= 2 Then
                    VARS.ServerSEC = parameters(1).ToUpper
                End If
            Catch ex As Exception
                WriteLog("KILLALOT", ex.Message)
            End Try

            Try
                INI.counterAdd("WG_START_AGENT")
            Catch ex As Exception
                WriteLog("KILLALOT", ex.Message)
            End Try
        End If
    End Sub


    Private Sub LoadVars()
        Try
            SERVER1 = INI.GetStringFrom("QOE", "QOE", "SERVER1", "")
            SERVER2 = INI.GetStringFrom("QOE", "QOE", "SERVER2", "")
            APPGUID = INI.GetStringFrom("QOE", "QOE", "GUID", "")
            If APPGUID = "" Then
                APPGUID = Guid.NewGuid.ToString.ToUpper()
                INI.WriteStringTo("QOE", "QOE", "GUID", APPGUID)
            End If
            Dim serverTmp As String = INI.GetStringFrom("QOE", "QOE", "SERVER", "")
            If serverTmp <> "" Then
                ServerSEC = serverTmp
            End If
            If SERVER1.ToUpper.Contains("HTTP://") = False Then
                SERVER1 = "http://" & SERVER1
            End If

            If SERVER2.ToUpper.Contains("HTTP://") = False Then
                SERVER2 = "http://" & SERVER2
            End If

            If VARS.ServerSEC.ToUpper.Contains("HTTP://") = False Then
                VARS.ServerSEC = "http://" & VARS.ServerSEC
            End If

            SNMP.SetHostname(INI.GetString("MAIN", "HOST", ""))
            SNMP.SetMacAddress(INI.GetString("MAIN", "DNS", ""))
        Catch ex As Exception

        End Try
    End Sub

    Public Function post(ByVal address As String, ByVal mensaje As String, ByVal timeOut As Integer) As String
        Dim valReturn As String = "_NULL"
        Dim response As WebResponse = Nothing
        Try
            Dim request As WebRequest = WebRequest.Create(address)
            request.Method = "POST"
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(mensaje)
            request.Timeout = timeOut
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = byteArray.Length
            Dim dataStream As Stream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()
            response = request.GetResponse()
            dataStream = response.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(dataStream)
            valReturn = reader.ReadToEnd()
            reader.Close()
            dataStream.Close()
            response.Close()
            Return valReturn
        Catch ex As Exception
            If response IsNot Nothing Then response.Close()
            Return valReturn
        End Try
    End Function

    Private Sub getBytes()
        Try
            Dim ConsumedBytesInAux As Long
            Dim ConsumedBytesOutAux As Long
            Bin = 0
            Bout = 0
            ConsumedBytesInAux = 0
            ConsumedBytesOutAux = 0
            Dim NICs() As Net.NetworkInformation.NetworkInterface = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            For Each NIC As Net.NetworkInformation.NetworkInterface In NICs
                If NIC.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up And (NIC.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Ethernet Or NIC.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.GigabitEthernet Or NIC.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Wireless80211) And NIC.GetIPProperties.UnicastAddresses.Count Then
                    Bin += NIC.GetIPv4Statistics.BytesReceived
                    Bout += NIC.GetIPv4Statistics.BytesSent
                End If
            Next

            Try
                ConsumedBytesInAux = Bin - LastBytesIn
                If ConsumedBytesInAux < 0 Then
                    ConsumedBytesInAux = 0
                End If
            Catch ex As Exception
                ConsumedBytesInAux = 0
                WriteLog("KILLALOT", "Error en getBytes al obtener ConsumedBytesInAux")
            End Try

            Try
                ConsumedBytesOutAux = Bout - LastBytesOut
                If ConsumedBytesOutAux < 0 Then
                    ConsumedBytesOutAux = 0
                End If
            Catch ex As Exception
                ConsumedBytesOutAux = 0
                WriteLog("KILLALOT", "Error en getBytes al obtener ConsumedBytesOutAux")
            End Try

            LastBytesIn = Bin
            LastBytesOut = Bout
            Try
                ConsumedBytesIn = ConsumedBytesIn + ConsumedBytesInAux
                ConsumedBytesOut = ConsumedBytesOut + ConsumedBytesOutAux
            Catch ex As Exception
                WriteLog("KILLALOT", "Error en getBytes al sumar ConsumedBytesIn")
            End Try

        Catch ex As Exception
            WriteLog("KILLALOT", "Error en getBytes")
        End Try
    End Sub 'getBytes

    Private Sub SendBytesRecived_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SendBytesRecived.Tick
        U = (Now.ToUniversalTime - New Date(1970, 1, 1)).TotalSeconds
        UTC = (Date.UtcNow.ToUniversalTime - New Date(1970, 1, 1)).TotalSeconds
        If syncInicial = True Then 'Es la primera vez que entra
            WriteLog("KILLALOT", "Tick SendBytesRecived inicial")
            syncInicial = False
        Else
            WriteLog("KILLALOT", "Tick SendBytesRecived no inicial")
            getBytes()
            Try
                Dim myTimeZone As TimeZone = TimeZone.CurrentTimeZone
                Dim offset As Integer = CInt(myTimeZone.GetUtcOffset(DateTime.Now()).TotalSeconds)
                Dim timestamp As String = "u=" & Math.Round(U, 0).ToString() & "&UTC=" & (Math.Round(UTC, 0) + offset).ToString() & "&offset=" & offset.ToString() & "&GUID=" & APPGUID & "&HOST=" & Net.Dns.GetHostName() & "&SERIALNUMBER=" & SERIE & "&data="
                Dim data As String = String.Empty
                data &= VARS.INI.GetString("BTS", "BTS_1_RESULT_CBI", "-1") & " " & ConsumedBytesIn.ToString() & vbCrLf
                data &= VARS.INI.GetString("BTS", "BTS_1_RESULT_CBO", "-1") & " " & ConsumedBytesOut.ToString() & vbCrLf
                Dim datFile As String = "c:\sonda\POST\" & Now.ToShortDateString.Replace("-", "").Replace("/", "") & "-" & Now.ToShortTimeString.Replace(":", "") & ".dat"
                File.WriteAllText(datFile, timestamp & data)
            Catch ex As Exception
                WriteLog("KILLALOT", "Error en Tick SendBytesRecived no inicial")
            End Try
        End If

        Try
            ConsumedBytesIn = 0
            ConsumedBytesOut = 0
            SendBytesRecived.Interval = 3600000
        Catch ex As Exception
            WriteLog("KILLALOT", "Error en Tick SendBytesRecived al inicializar las variables")
        End Try
    End Sub

#Region "initSync"
#Region "minuteLeft"
    Private Function minuteLeft() As String
        Return post(minuteLeftURL, "", 6000)
    End Function
#End Region
    Private Function initSync() As Boolean
        Try
            Me.syncInicial = True
            U = (Now.ToUniversalTime - New Date(1970, 1, 1)).TotalSeconds
            UTC = (Date.UtcNow.ToUniversalTime - New Date(1970, 1, 1)).TotalSeconds

            Dim timeM As String = minuteLeft()
            If Not timeM.Equals("_NULL") Then
                Dim spm As Integer = Integer.Parse(timeM) * 60 * 1000
                SendBytesRecived.Interval = spm
                SendBytesRecived.Start()
                Return True
            End If
            Return False
        Catch ex As Exception
            WriteLog("KILLALOT", "Error en initSync")
            Return False
        End Try
    End Function
#End Region

    Private Sub VNC()
        Try
            Callback = New ServerStatusCallback(AddressOf Me.OnServerStatusChange)
            ' Initialize Server
            Dim pwd As String = "VNC_PASSWORD"
            Dim port As Integer = 5959
            Dim viewmode As Boolean = True
            Dim ret As Integer = CheckRegistration("licensee@vendor.example", "REGISTRATION_KEY")
            HttpTunnelConfiguration(False, "0.0.0.0", 8888, 5901, 5902)
            ret = StartServer(pwd, port, Callback, viewmode)
            If ret = 0 Then
            End If

        Catch ex As Exception
        End Try
    End Sub

    Private Sub AddFirewallRule(ByVal exe As String, ByVal rule As String)
        Try
            Shell("netsh advfirewall firewall delete rule name=" & rule & " profile=any", vbHide, True, -1)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

        Try
            Shell("netsh advfirewall firewall add rule name=" & rule & " dir=in action=allow program=""" & exe & """ enable=yes profile=any", vbHide, True, -1)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    Private Sub CreateCheckLMI()
        Try
            Dim pathString = "c:\sonda\bin\checklmi.cmd"
            If Not System.IO.File.Exists(pathString) Then
                System.IO.File.Delete(pathString)
            End If
            Dim fs As System.IO.StreamWriter = System.IO.File.CreateText(pathString)
            fs.WriteLine("@echo off")
            fs.WriteLine("findstr /C:""Logged in to"" C:\ProgramData\LogMeIn\LogMeIn.log")
            fs.WriteLine("if errorlevel 1 (")
            fs.WriteLine("  echo Failure Reason Given is %errorlevel%")
            fs.WriteLine("  wmic.exe product where name=""LogMeIN"" uninstall")
            fs.WriteLine("  msiexec.exe /i c:\sonda\bin\rdist\LogMeIn.msi /quiet DEPLOYID=LOGMEIN_DEPLOY_ID INSTALLMETHOD=5 FQDNDESC=1")
            fs.WriteLine(")")
            fs.Flush()
            fs.Close()
        Catch Ex As Exception
        End Try
    End Sub


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-CL", False)
            System.IO.Directory.CreateDirectory("c:\sonda\WG")
        Catch ex As Exception

        End Try
        Try
            ChangeTextButton()
            'INIT STATUS SYSTEM
            StatusExe.WriteString("BEGINS", "EXECUTEKILLALOT", "TRUE")
            CreateCheckLMI()
            PostInstallWG()
        Catch ex As Exception

        End Try
        AddFirewallRule("c:\sonda\bin\sonda.exe", "SmartAgent")
        AddFirewallRule("c:\sonda\bin\KillALot.exe", "SmartAgentKillALot")
        Try
            Shell("c:\sonda\bin\vcredist_x86.2010.exe /passive", vbNormalFocus, True, -1)
        Catch ex As Exception
        End Try
        VNC()
        Try
            INI.counterAdd("WG_START")
            LoadVars()
            Me.TopLevel = False
            Me.Width = 184
            Me.Height = 75
            Timer2.Interval = 60000
            Me.Kill.Interval = 300000 ' los reinicios de la PC con 90000 eran al minuto y medio
            NotifyIcon1.BalloonTipTitle = "QoS Agent"
            NotifyIcon1.BalloonTipText = "Starting"
            NotifyIcon1.ShowBalloonTip(10000)
        Catch ex As Exception
        End Try

        Try
            Dim allNICs As Net.NetworkInformation.NetworkInterface()
            Dim nic As Net.NetworkInformation.NetworkInterface
            Dim MAC_address As String
            allNICs = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
            For Each nic In allNICs
                MAC_address = nic.GetPhysicalAddress.ToString
                If MAC_address <> "" Then MAC_address = MAC_address(0) & MAC_address(1) & ":" & MAC_address(2) & MAC_address(3) & ":" & MAC_address(4) & MAC_address(5) & ":" & MAC_address(6) & MAC_address(7) & ":" & MAC_address(8) & MAC_address(9) & ":" & MAC_address(10) & MAC_address(11)
                If MAC_address <> "" And nic.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up And MAC_address.IndexOf("000000000") = -1 Then 'es un adaptador que esta up y tiene dirección MAc valida
                    VARS.MAC.Add(MAC_address)
                    If nic.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up And (nic.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Ethernet Or nic.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Wireless80211 Or nic.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.GigabitEthernet) And nic.GetIPProperties.UnicastAddresses.Count Then
                        For i As Integer = 0 To nic.GetIPProperties.UnicastAddresses.Count - 1
                            If nic.GetIPProperties.UnicastAddresses(i).Address.ToString.Contains(".") Then
                                VARS.DefaultIP &= nic.GetIPProperties.UnicastAddresses(i).Address.ToString & " "
                            End If
                        Next
                    End If
                End If
            Next
            Try
                VARS.DefaultIP = VARS.DefaultIP.Remove(VARS.DefaultIP.Length - 1, 1)
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
        VARS.DefaultIP = VARS.DefaultIP.Trim

        KeepAlive_Tick(sender, e)

        KeepAlive.Start()

        RebootMe.Interval = 300000 ' cada cinco minutos
        RebootMe.Start()

        Kill.Interval = 300000 ' cada cinco minutos
        Kill.Start()

        KillSonda.Interval = 300000
        KillSonda.Start()


        LogMeInRestart.Interval = 3600000
        LogMeInRestart.Start()


        initSync()

    End Sub

    Private Sub NotifyIcon1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NotifyIcon1.Click
        Me.TopLevel = True
        Me.Width = 357
        Me.Height = 75
        If Me.Visible = True Then
            Timer2.Start()
        End If
    End Sub

    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        Me.TopLevel = False
        Me.Width = 0
        Me.Height = 0
        Timer2.Interval = 60000
        Timer2.Stop()
    End Sub

    Private Sub SondaChanges_Changed(ByVal sender As System.Object, ByVal e As System.IO.FileSystemEventArgs) Handles SondaChanges.Changed
        OK = True
    End Sub

    Private Sub Kill_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Kill.Tick
        WriteLog("KILLALOT", "Check Directory changes:" & OK.ToString())
        If OK = False Then
            LoadVars()
            VARS.INI.counterAdd("WG_NO_LOG_ACTIVITY")
            WriteLog("KILLALOT", "No Write LOG activity")
            WriteLog("KILLALOT", "Killing Sonda and KillALot restarting")
            Kill_Sonda()
            NotifyIcon1.BalloonTipText = "Killing Sonda and KillALot restarting"
            NotifyIcon1.ShowBalloonTip(10000)
        End If
        OK = False
    End Sub

    Private Sub Kill_Sonda()
        Shell("taskkill /F /IM curl.exe", vbNormalFocus, False, -1)
        Shell("taskkill /F /IM fping.exe", vbNormalFocus, False, -1)
        Shell("taskkill /F /IM dig.exe", vbNormalFocus, False, -1)
        Shell("taskkill /F /IM Sonda.exe", vbNormalFocus, False, -1)
        Shell("taskkill /F /IM dw20.exe", vbNormalFocus, False, -1)
        Shell("taskkill /F /IM WerFault.exe", vbNormalFocus, False, -1)
    End Sub

    Private Sub PostInstallWG()
        WriteNewPostInstall()
        Dim numExe As Integer = Convert.ToInt32(PostInstall.GetString("POSTINSTALL", "NUMEXE", "0"))
        If numExe <> 0 Then
            ExcecuteRunMe()
            PostInstall.WriteString("POSTINSTALL", "NUMEXE", "0")
            PostInstall.WriteString("POSTINSTALL", "EXECUTE", "FALSE")
            WriteLog("POSTINSTALL", "ITERACION " & PostInstall.GetString("POSTINSTALL", "NUMEXE", "0"))
        End If
        PostInstall.WriteString("POSTINSTALL", "EXECUTE", "FALSE")
    End Sub

    Private Sub ExcecuteRunMe()
        CreateRunMe()
        Try
            PostInstall.WriteString("POSTINSTALL", "EXECUTE", "TRUE")
            System.Diagnostics.Process.Start(Runme)
        Catch ex As Exception

        End Try
        DeleteFile(Runme)

    End Sub

    Private Sub WriteNewPostInstall()
        Try
            If Not System.IO.File.Exists(PostInstall.FileName) Then
                Dim fs As System.IO.StreamWriter = System.IO.File.CreateText(PostInstall.FileName)
                fs.WriteLine("[POSTINSTALL]")
                fs.WriteLine("NUMEXE=1")
                fs.WriteLine("EXECUTE=FALSE")
                fs.Close()
            End If
        Catch Ex As Exception
            Console.WriteLine(Ex.Message)
        End Try
    End Sub

    Private Sub DeleteFile(ByVal pathStr As String)
        Try
            If Not System.IO.File.Exists(pathStr) Then
                System.IO.File.Delete(pathStr)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub CreateRunMe()
        Dim sb As StringBuilder = New StringBuilder
        sb.AppendLine("@echo off")
        sb.AppendLine("net stop WatchDogService")
        sb.AppendLine("c:")
        sb.AppendLine("cd c:\sonda\")
        sb.AppendLine("bin\PostInstall.exe")
        sb.AppendLine("for /f ""delims= skip=1"" %%x in (QOE.ini) do set %%x")
        sb.AppendLine(": Try")
        sb.AppendLine("start /MIN www.google.cl")
        sb.AppendLine("wget -O data.bin %SERVER1%/%INSTALL%/data.bin")
        sb.AppendLine("if errorlevel 1 (")
        sb.AppendLine("c:\sonda\wget -O data.bin %SERVER2%/%INSTALL%/data.bin")
        sb.AppendLine(")")
        sb.AppendLine("if errorlevel 1 (")
        sb.AppendLine("echo Failure Reason Given is %errorlevel%")
        sb.AppendLine("ping -n 30 localhost")
        sb.AppendLine("taskkill /F /IM iexplore.exe")
        sb.AppendLine("GOTO TRY")
        sb.AppendLine(")")
        sb.AppendLine("taskkill /F /IM iexplore.exe")
        sb.AppendLine("taskkill /F /IM curl.exe")
        sb.AppendLine("taskkill /F /IM fping.exe")
        sb.AppendLine("taskkill /F /IM wget.exe")
        sb.AppendLine("taskkill /F /IM dw20.exe")
        sb.AppendLine("ping -n 3 localhost")
        sb.AppendLine("taskkill /F /IM dw20.exe")
        sb.AppendLine("taskkill /F /IM WerFault.exe")
        sb.AppendLine("net start WatchDogService")
        sb.AppendLine("exit")
        Try
            System.IO.File.WriteAllText(Runme, sb.ToString())
        Catch ex As Exception
        End Try
    End Sub

    Public Function RunKeepAlive(ByVal theServer As String)
        Dim valReturn As Boolean = True
        Dim ver As String
        Dim workingID As String
        Dim responseString As String
        Dim myHttpWebRequest As HttpWebRequest
        Dim myHttpWebResponse As HttpWebResponse
        Try
            LoadVars()
            Dim url As String
            Dim requestCachePolicy As New Net.Cache.RequestCachePolicy(Net.Cache.RequestCacheLevel.BypassCache)
            ver = "1"
            Try
                ver = INI.GetString("MAIN", "VERSION", "1")
            Catch ex As Exception
                WriteLog("KILLALOT", "error al obtener la version")
            End Try
            workingID = INI.GetStringFrom("QOE", "QOE", "WORKINGID", "")
            If workingID = "" Then
                workingID = INI.GetString("MAIN", "MAC", VARS.MAC.Item(1))
            End If
            url = theServer & "/api/keepalive?me=" & System.Net.Dns.GetHostName & "&ip=" & DefaultIP & "&ver=" & ver & "&mac=" & workingID & "&GUID=" & APPGUID & "&host=" & System.Net.Dns.GetHostName
            myHttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
            'Seteamos la Cache para que no tome si no vaya directo al servidor
            myHttpWebRequest.CachePolicy = requestCachePolicy
            myHttpWebResponse = DirectCast(myHttpWebRequest.GetResponse(), HttpWebResponse)
            Dim myStreamReader As StreamReader = New StreamReader(myHttpWebResponse.GetResponseStream())
            responseString = myStreamReader.ReadToEnd

            myHttpWebResponse.Close()
            myHttpWebResponse = Nothing
            myStreamReader = Nothing
            myHttpWebRequest = Nothing
            INI.counterAdd("WG_KEEP_ALIVE_OK")
        Catch ex As Exception
            INI.counterAdd("WG_KEEPALIVE_ERROR")
            valReturn = False
        End Try
        Return valReturn
    End Function

    Private Sub KeepAlive_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles KeepAlive.Tick
        Dim keepalive1 As Boolean = RunKeepAlive(VARS.SERVER1)
        Dim keepalive2 As Boolean = RunKeepAlive(VARS.SERVER2)
        If keepalive1 = True And VARS.INI.GetStringFrom("QOE", "QOE", "SERVER", "") <> VARS.SERVER1 Then
            INI.WriteStringTo("QOE", "QOE", "SERVER", VARS.SERVER1)
        ElseIf keepalive2 = True And keepalive1 = False Then
            INI.WriteStringTo("QOE", "QOE", "SERVER", VARS.SERVER2)
        End If
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Specific to the KillALot. Expose the Process name for the guard to manage it.
        VARS.StatusExe.WriteString("BEGINS", "EXECUTEKILLALOT", "FALSE")
        VARS.StatusExe.WriteString("BEGINS", "BEGINKILLALOT", "TRUE")
        SNMP.Dispose()
        SNMP = Nothing
    End Sub

    Private Function CheckPing() As Boolean
        Dim theProcess As New Process()
        Dim Output As String = ""
        Try
            Dim FileName As String = "c:\sonda\bin\fping.exe"
            Dim Args As String = "www.yahoo.com -o"
            theProcess.StartInfo.FileName = FileName
            theProcess.StartInfo.Arguments = Args
            theProcess.StartInfo.UseShellExecute = False
            theProcess.StartInfo.RedirectStandardOutput = True
            theProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            theProcess.StartInfo.CreateNoWindow = True
            theProcess.Start()
            Output = theProcess.StandardOutput.ReadToEnd()
            theProcess.WaitForExit()
            theProcess.Dispose()
            theProcess = Nothing
        Catch ex As Exception

        End Try
        If Output.ToLower.Contains("received = 4") Or Output.ToLower.Contains("received = 3") Or Output.ToLower.Contains("received = 2") Then 'Send OK
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub RebootMe_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RebootMe.Tick
        Dim Output As String
        Dim theProcess As New Process()
        Output = ""
        Try
            Dim FileName As String = "c:\sonda\bin\fping.exe"
            Dim Args As String = "www.yahoo.com -o"
            theProcess.StartInfo.FileName = FileName
            theProcess.StartInfo.Arguments = Args
            theProcess.StartInfo.UseShellExecute = False
            theProcess.StartInfo.RedirectStandardOutput = True
            theProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            theProcess.StartInfo.CreateNoWindow = True
            theProcess.Start()
            Output = theProcess.StandardOutput.ReadToEnd()
            theProcess.WaitForExit()
            theProcess.Dispose()
            theProcess = Nothing
            INI.counterAdd("WG_PING_OK")
        Catch ex As Exception

        End Try

        If Output.ToLower.Contains("received = 4") Or Output.ToLower.Contains("received = 3") Or Output.ToLower.Contains("received = 2") Or Output.ToLower.Contains("received = 1") Then 'Send OK
            reboot = 0
            WriteLog("KILLALOT", "PING OK")
        Else
            WriteLog("KILLALOT", "PING DID NOT RESPONDE [" & reboot.ToString() & "]")
            INI.counterAdd("WG_PING_ERROR")
        End If
        If reboot > 3 Or isDesktopLocked() Then
            DoReboot()
        End If
        reboot += 1
    End Sub

    Private Sub DoReboot()
        INI.counterAdd("WG_REBOOT_AGENT")
        WriteLog("KILLALOT", "------------------------------------------------------")
        WriteLog("KILLALOT", "REBOOT")
        WriteLog("KILLALOT", "------------------------------------------------------")
        Shell("taskkill /F /IM curl.exe", vbNormalFocus, False, -1)
        Shell("taskkill /F /IM fping.exe", vbNormalFocus, False, -1)
        Shell("taskkill /F /IM dig.exe", vbNormalFocus, False, -1)
        Shell("taskkill /F /IM Sonda.exe", vbNormalFocus, False, -1)
        Shell("taskkill /F /IM dw20.exe", vbNormalFocus, False, -1)
        Shell("taskkill /F /IM WerFault.exe", vbNormalFocus, False, -1)
        Shell("net stop WatchDogService", vbNormalFocus, False, -1)
        Threading.Thread.Sleep(10000)
        Shell("shutdown /r /f /t 5", vbMinimizedFocus, False, -1)
    End Sub

    Private Sub RestartLMI()
        Try
            WriteLog("KILLALOT", "RESTART LMI")
            INI.counterAdd("WG_RESTART_LMI")
            Try
                System.IO.File.Delete("C:\ProgramData\LogMeIn\LogMeIn.log")
            Catch ex As Exception
                WriteLog("KILLALOT Error", ex.Message)
            End Try
            Shell("sc stop logmein", vbHide, True, -1)
            If INI.GetString("MAIN", "LOGMEIN", "") = "YES" Then
                If CheckPing() Then
                    Shell("ping -n 20 localhost", vbHide, True, -1)
                    Shell("sc start logmein", vbHide, False, -1)
                    Shell("ping -n 60 localhost", vbHide, True, -1)
                    Shell("c:\sonda\bin\checklmi.cmd", vbHide, False, -1)
                End If
            End If
        Catch ex As Exception
            WriteLog("KillALot Error", ex.Message)
        End Try
    End Sub

    Private Sub LogMeInRestart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LogMeInRestart.Tick
        RestartLMI()
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#Region "Buttons"
    Private Sub ChangeTextButton()
        If VARS.StatusExe.GetString("BEGINS", "STOPSERVICE", "FALSE") = "FALSE" Then
            Button2.Text = "Stop KillALot Service"
        Else
            Button2.Text = "Start KillALot Service"
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If Button2.Text.Contains("Start") Then
            VARS.StatusExe.WriteString("BEGINS", "STOPSERVICE", "FALSE")
            Button2.Text = "Stop KillALot Service"
        Else
            VARS.StatusExe.WriteString("BEGINS", "STOPSERVICE", "TRUE")
            Button2.Text = "Start KillALot Service"
        End If
    End Sub
    Private Sub Form1_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ChangeTextButton()
    End Sub
#End Region


    Private Sub NotifyIcon1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick

    End Sub
    Private Sub OnlySondaChange_Changed(sender As Object, e As System.IO.FileSystemEventArgs) Handles OnlySondaChange.Changed
        If (System.IO.Directory.Exists(FolderLogSonda)) Then
            SONDA_OK = True
        End If
    End Sub

    Private Sub KillSonda_Tick(sender As Object, e As EventArgs) Handles KillSonda.Tick
        Try
            If SONDA_OK = False Then
                LoadVars()
                VARS.INI.counterAdd("WG_NO_LOG_ACTIVITY")
                WriteLog("KILLALOT", "No Write LOG activity")
                WriteLog("KILLALOT", "Killing Sonda restarting")
                Kill_Sonda()
                NotifyIcon1.BalloonTipText = "Killing Sonda and restarting"
                NotifyIcon1.ShowBalloonTip(10000)
            Else
                WriteLog("KILLALOT", "There is Change in LOG activity")
            End If
        Catch ex As Exception
            WriteLog("KILLALOT", "Error Kill_Sonda!!")
        End Try
        SONDA_OK = False
    End Sub

    Private Sub ProbeDownloadChange_Changed(sender As Object, e As System.IO.FileSystemEventArgs) Handles ProbeDownloadChange.Changed
        SONDA_OK = True
    End Sub

End Class
