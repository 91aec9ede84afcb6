Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Net.NetworkInformation
Imports System.Net
Imports System.IO
Imports KillALot.VARS

Public Class INIFiles
    ''' <summary>
    ''' Path of the INI file that GetString, GetInteger, GetBoolean, WriteString and Flush work on;
    ''' it is set once by the constructor and read through FileName.
    ''' </summary>
    Dim strIniFile As String

    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, _
                                                   ByVal lpKeyName As String, _
                                                   ByVal lpDefault As String, _
                                                   ByVal lpReturnedString As StringBuilder, _
                                                   ByVal nSize As Integer, _
                                                   ByVal lpFileName As String) As Integer
    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, _
                                                     ByVal lpKeyName As String, _
                                                     ByVal lpString As String, _
                                                     ByVal lpFileName As String) As Integer
    Private Declare Ansi Function GetPrivateProfileInt Lib "kernel32.dll" Alias "GetPrivateProfileIntA" (ByVal lpApplicationName As String, _
                                                 ByVal lpKeyName As String, _
                                                 ByVal nDefault As Integer, _
                                                 ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Second binding to WritePrivateProfileStringA, declared with Integer parameters so that Flush
    ''' can pass 0 (null) for section, key and value, which makes Windows flush its cached copy of
    ''' the named file.
    ''' </summary>
    Private Declare Ansi Function FlushPrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As Integer, _
                                                     ByVal lpKeyName As Integer, _
                                                     ByVal lpString As Integer, _
                                                     ByVal lpFileName As String) As Integer

    Public Sub New(ByVal Filename As String)
        strIniFile = Filename
    End Sub
    ReadOnly Property FileName() As String
        Get
            Return strIniFile
        End Get
    End Property
    ''' <summary>
    ''' Tries each MAC address in VARS.MAC in turn, so Discover must have filled that list first;
    ''' with an empty list the loop never runs and the function returns False.
    ''' </summary>
    Private Function GetINIs(ByVal iniName As String) As Boolean
        For Each macAddress As String In MAC
            Try
                ' An empty name falls back to the machine's host name, so the file becomes
                ' SystemDir & host & ".ini".
                If iniName = "" Then
                    iniName = Dns.GetHostName()
                End If

                Dim iniPath As String = SystemDir & iniName & ".ini"
                Try
                    ' The old file is removed before the download, and a failed delete is ignored;
                    ' the later write overwrites the file anyway.
                    System.IO.File.Delete(iniPath)
                Catch ex As Exception

                End Try

                ' The server expects the address without separators, e.g. "AA:BB:CC:DD:EE:FF"
                ' becomes "AABBCCDDEEFF", and that form is also what gets stored in WORKINGMAC.
                macAddress = macAddress.Replace(":", "")
                Dim url As String = KillALot.VARS.ServerSEC & "/api/getIni/" & macAddress & "/" & iniName
                ' The cache is bypassed so each call fetches the current file from the server.
                Dim cachePolicy As New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.BypassCache)
                Dim req As HttpWebRequest = HttpWebRequest.Create(url)
                req.CachePolicy = cachePolicy

                Dim response As HttpWebResponse = req.GetResponse()
                Dim streamReader As New IO.StreamReader(response.GetResponseStream())
                Dim txt As String = streamReader.ReadToEnd()
                response.Close()
                response = Nothing
                streamReader = Nothing
                req = Nothing
                ' Bare LF line ends become CRLF before the text is saved. Text that already uses
                ' CRLF would end up with CR CR LF.
                Dim crlfText As String = txt.Replace(vbLf, vbCrLf)

                Dim sw As StreamWriter = New StreamWriter(iniPath, False)
                sw.WriteLine(crlfText)
                sw.Dispose()
                sw.Close()

                ' Success is judged by VARS.INI, not by this instance. A non-empty MAIN/LIC value
                ' stops the loop; otherwise WORKINGMAC is cleared and the next address is tried.
                If KillALot.VARS.INI.GetString("MAIN", "LIC", "") <> "" Then

                    KillALot.VARS.INI.WriteString("MAIN", vbCrLf & "MAC", macAddress)
                    KillALot.VARS.WORKINGMAC = macAddress
                    Return True
                Else
                    KillALot.VARS.WORKINGMAC = ""
                End If
            Catch ex As Exception
                ' Any network or file error only skips to the next address. If no address
                ' succeeds, the function ends with its default value, False.
                GetINIs = False
            End Try
        Next
    End Function

    ''' <summary>
    ''' Succeeds only if the download reported success and this instance's own file also has a
    ''' non-empty MAIN/LIC value.
    ''' </summary>
    Public Function GetIniFile(ByVal iniName As String) As Boolean
        If GetINIs(iniName) Then
            If GetString("MAIN", "LIC", "") <> "" Then
                Return True
            End If

        End If
        Return False
    End Function

    ''' <summary>
    ''' Fills VARS.MAC with the formatted address of each adapter, then gathers the IPv4 addresses
    ''' of adapters that are up and wired or wireless.
    ''' </summary>
    Public Sub Discover()
        Try
            Dim nics As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()
            Dim ip As String = ""
            For Each nic In nics
                Try
                    Dim address = nic.GetPhysicalAddress.ToString
                    ' Builds "AA:BB:CC:DD:EE:FF" from the 12-character hex string. A shorter
                    ' address makes the indexing throw, and the inner Catch skips that adapter.
                    Dim macAddress As String = address(0) & address(1) & ":" & address(2) & address(3) & ":" & address(4) & address(5) & ":" & address(6) & address(7) & ":" & address(8) & address(9) & ":" & address(10) & address(11)
                    ' Each address that formats is added here, before the status and type checks
                    ' below.
                    KillALot.VARS.MAC.Add(macAddress)

                    If macAddress <> "" And nic.OperationalStatus = OperationalStatus.Up And macAddress.IndexOf("000000000") = -1 Then
                        If (nic.OperationalStatus = OperationalStatus.Up And (nic.NetworkInterfaceType = NetworkInterfaceType.Ethernet Or nic.NetworkInterfaceType = NetworkInterfaceType.Wireless80211 Or nic.NetworkInterfaceType = NetworkInterfaceType.GigabitEthernet)) And nic.GetIPProperties().UnicastAddresses.Count Then
                            For i = 0 To nic.GetIPProperties().UnicastAddresses.Count - 1
                                If nic.GetIPProperties().UnicastAddresses(i).Address.ToString.Contains(".") Then
                                    ip = ip & nic.GetIPProperties().UnicastAddresses(i).Address.ToString & ";"
                                End If
                            Next
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next nic
            Try
                ' Drops the trailing ";". When no address was found, Remove(-1) throws and the
                ' Catch leaves ip empty.
                ip = ip.Remove(ip.Length - 1, 1)
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
    End Sub

    Function GetString(ByVal Section As String, ByVal Key As String, ByVal [Default] As String) As String
        Try
            ' Values longer than the buffer capacity are cut off by the API.
            Dim sb As New StringBuilder(122256)
            Dim i As Integer = GetPrivateProfileString(Section, Key, [Default], sb, sb.Capacity, strIniFile)
            ' The API returns the number of characters copied, so Left trims to exactly that
            ' length. A missing key yields the default; a count of 0 gives "".
            Return (If(i > 0, Left(sb.ToString(), i), ""))
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Function GetStringFrom(ByVal Filename As String, ByVal Section As String, ByVal Key As String, ByVal [Default] As String) As String
        Try
            Dim sb As New StringBuilder(122256)
            ' Same as GetString, but reads SystemDir & Filename & ".ini" instead of strIniFile.
            Dim i As Integer = GetPrivateProfileString(Section, Key, [Default], sb, sb.Capacity, SystemDir & Filename & ".ini")
            Return (If(i > 0, Left(sb.ToString(), i), ""))
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Function GetInteger(ByVal Section As String, ByVal Key As String, ByVal [Default] As Integer) As Integer
        Return GetPrivateProfileInt(Section, Key, [Default], strIniFile)
    End Function
    Function GetIntegerFrom(ByVal Filename As String, ByVal Section As String, ByVal Key As String, ByVal [Default] As Integer) As Integer
        Return GetPrivateProfileInt(Section, Key, [Default], SystemDir & Filename & ".ini")
    End Function
    Function GetBoolean(ByVal Section As String, ByVal Key As String, ByVal [Default] As Boolean) As Boolean
        ' A True default is passed as -1. Any non-zero stored number reads as True.
        Return GetPrivateProfileInt(Section, Key, (If([Default], -1, 0)), strIniFile) <> 0
    End Function
    Sub WriteString(ByVal Section As String, ByVal Key As String, ByVal Value As String)
        WritePrivateProfileString(Section, Key, Value, strIniFile)
        Flush()
    End Sub
    Sub WriteStringTo(ByVal strFileName As String, ByVal Section As String, ByVal Key As String, ByVal Value As String)

        WritePrivateProfileString(Section, Key, Value, SystemDir & strFileName & ".ini")
        Flush()
    End Sub
    Sub WriteInteger(ByVal Section As String, ByVal Key As String, ByVal Value As Integer)
        ' The Integer is turned into text by an implicit conversion, e.g. 42 is stored as "42".
        WriteString(Section, Key, Value)
        Flush()
    End Sub
    Sub WriteIntegerTo(ByVal strFileName As String, ByVal Section As String, ByVal Key As String, ByVal Value As Integer)
        WriteStringTo(strFileName, Section, Key, Value)
        Flush()
    End Sub
    Sub WriteBoolean(ByVal Section As String, ByVal Key As String, ByVal Value As Boolean)
        ' Stored as "-1" or "0", which GetBoolean reads back as True or False.
        WriteString(Section, Key, (If(Value, -1, 0)))
        Flush()
    End Sub
    Private Sub Flush()
        ' Always flushes strIniFile, also when the write went to another file through
        ' WriteStringTo.
        FlushPrivateProfileString(0, 0, 0, strIniFile)
    End Sub
    Public Sub counterAdd(ByVal ID As String)
        ' Reads SystemDir\COUNTER.ini through VARS.INI, with the key in upper case, so "abc" and
        ' "ABC" share one counter. The implicit conversion to Integer throws if the stored text is
        ' not numeric.
        Dim value As Integer = KillALot.VARS.INI.GetStringFrom("COUNTER", "COUNTER", ID.ToUpper, "0")
        ' Adds one and writes the result back, e.g. a stored "4" becomes "5".
        KillALot.VARS.INI.WriteStringTo("COUNTER", "COUNTER", ID.ToUpper, (value + 1).ToString)
    End Sub

    Public Sub counterReset(ByVal ID As String)

        ' Sets the counter to "0", the same value counterAdd assumes when the key is missing.
        KillALot.VARS.INI.WriteStringTo("COUNTER", "COUNTER", ID.ToUpper, "0")

    End Sub

End Class
