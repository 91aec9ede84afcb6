Imports SNMPv2
Imports KillALot.INIFiles

Module VARS

    Public Const SystemDir As String = "c:\sonda\"
    Public Const Runme As String = "c:\sonda\bin\AutoRunMe.bat"
    Public OK As Boolean = True
    Public SONDA_OK As Boolean = True



    Public ServerSEC As String = "http://server.example"

    Public SERVER1 As String = ""
    Public SERVER2 As String = ""
    Public URL As String = ServerSEC & "/install/upgrade.cmd"

    Public MAC As New Collection
    Public DefaultIP As String = ""
    Public SNMP As New SNMPv2.BSWSNMPv2C(1161, "public", "c:\sonda\log.log")
    Public reboot As Integer = 0
    Public FolderLogSonda As String = "c:\sonda\LogSonda"

    Public INI As New INIFiles(SystemDir & System.Net.Dns.GetHostName() & ".ini")
    Public StatusExe As New INIFiles(SystemDir & "bin\begins.ini")
    Public PostInstall As New INIFiles(SystemDir & "bin\PostInstall.txt")
    Public WORKINGMAC As String = ""


End Module
