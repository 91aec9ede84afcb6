Imports System.Net.NetworkInformation
Imports Microsoft.Win32
Imports KillALot.Form1
Imports SNMPv2
Imports KillALot.INIFiles

Public Module VARS

#Region "VARS"
    Public Const SystemDir As String = "c:\sonda\"
    Public Const Runme As String = "c:\sonda\bin\AutoRunMe.bat"
    Public OK As Boolean = False
    Public DefaultIP As String = ""
    Public Domain As String
    Public MAC As Collection = New Collection
    Public Heartbeat As Integer = 0
    Public homepath As String = My.Application.Info.DirectoryPath
    Public FILEENVIADA As Boolean = False
    Public POSTENVIADO As Boolean = False
#End Region


#Region "Configuraciones de la WG"

    Public INI As INIFiles = New INIFiles(SystemDir & System.Net.Dns.GetHostName() & ".ini")
    Public StatusExe As INIFiles = New INIFiles(SystemDir & "bin\begins.ini")
    Public infoMK As INIFiles = New INIFiles(homepath & "\INFOMK.INI")
    Public SNMP As SNMPv2.BSWSNMPv2C = New SNMPv2.BSWSNMPv2C(1161, "public", "c:\sonda\log.log")
    Public SERVER1 As String = ""
    Public SERVER2 As String = ""
    Public reboot As Integer = 0
    Public ServerSEC As String = "http://server.example"
    Public URL As String = ServerSEC & "/install/upgrade.cmd"
    Public WORKINGMAC As String = ""
#End Region

#Region "Probe"
    Public FolderLogSonda As String = "C:\SONDA\LogSonda"
    Public SONDA_OK As Boolean = True
#End Region


#Region "PostInstall"
    Public PostInstall As INIFiles = New INIFiles("c:\sonda\bin\PostInstall.ini")
#End Region


End Module
