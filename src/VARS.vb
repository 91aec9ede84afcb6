Imports System.Net.NetworkInformation
Imports Microsoft.Win32
Imports KillALot.Form1

Public Module VARS

#Region "VARS"
    Public OK As Boolean = False
    Public DefaultIP As String
    Public Domain As String
    Public MAC As Collection = New Collection
    Public Heartbeat As Integer = 0
    Public homepath As String = My.Application.Info.DirectoryPath
    Public FILEENVIADA As Boolean = False
    Public POSTENVIADO As Boolean = False
#End Region


#Region "Configuraciones de la WG"

    Public INI As KillALot.Ini = New KillALot.Ini(homepath & "\QOE.ini")
    Public StatusExe As KillALot.Ini = New KillALot.Ini(homepath & "\STATUSEXE.INI")
    Public infoMK As KillALot.Ini = New KillALot.Ini(homepath & "\INFOMK.INI")
    Public SNMP As KillALot.SNMP_Device = New KillALot.SNMP_Device()
    Public SERVER1 As String = ""
    Public SERVER2 As String = ""
    Public reboot As Integer = 0
    Public ServerSEC As String = ""
#End Region

#Region "Probe"
    Public FolderLogSonda As String = "C:\SONDA\LogSonda"
    Public SONDA_OK As Boolean = True
#End Region


#Region "PostInstall"
    Public PostInstall As KillALot.Ini = New KillALot.Ini("c:\sonda\bin\PostInstall.ini")
#End Region


End Module
