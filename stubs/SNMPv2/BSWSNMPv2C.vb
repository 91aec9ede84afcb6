' Stand-in for the SNMPv2 library (class BSWSNMPv2C), outside code that no registry serves.
' A small SNMPv2c agent: GetRequest with its community is answered with the hostname (sysName.0)
' and the MAC address (ifPhysAddress.1) last set, as OCTET STRING; other OIDs get noSuchObject.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class BSWSNMPv2C
    Implements IDisposable

    Private udp As UdpClient
    Private ReadOnly community As String
    Private ReadOnly logFile As String
    Private hostname As String = ""
    Private macAddress As String = ""

    Public Sub New(ByVal port As Integer, ByVal community As String, ByVal logFile As String)
        Me.community = community
        Me.logFile = logFile
        Try
            udp = New UdpClient(port)
            udp.BeginReceive(AddressOf Received, Nothing)
        Catch ex As Exception
            Log("SNMP agent can't bind UDP port " & port & ": " & ex.Message)
        End Try
    End Sub

    Public Sub SetHostname(ByVal name As String)
        hostname = name
    End Sub

    Public Sub SetMacAddress(ByVal mac As String)
        macAddress = mac
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If udp IsNot Nothing Then udp.Close()
        udp = Nothing
    End Sub

    Private Sub Log(ByVal msg As String)
        Try
            File.AppendAllText(logFile, Now.ToString & ":SNMP=" & msg & vbCrLf)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Received(ByVal ar As IAsyncResult)
        Dim peer As New IPEndPoint(IPAddress.Any, 0)
        Dim packet As Byte()
        Try
            packet = udp.EndReceive(ar, peer)
        Catch ex As Exception
            Return ' closed by Dispose
        End Try
        Try
            Dim answer As Byte() = Respond(packet, peer)
            If answer IsNot Nothing Then udp.Send(answer, answer.Length, peer)
        Catch ex As Exception
            Log("dropped a malformed request from " & peer.ToString() & ": " & ex.Message)
        End Try
        Try
            udp.BeginReceive(AddressOf Received, Nothing)
        Catch ex As Exception
        End Try
    End Sub

    ' Reads the BER element at pos: its tag, the start and length of its content.
    Private Shared Function ReadTlv(ByVal b As Byte(), ByVal pos As Integer, ByRef start As Integer, ByRef length As Integer) As Byte
        length = b(pos + 1)
        start = pos + 2
        If length > 127 Then
            Dim n As Integer = length And 127
            length = 0
            For i As Integer = 0 To n - 1
                length = length * 256 + b(start + i)
            Next
            start += n
        End If
        If start + length > b.Length Then Throw New InvalidDataException("truncated BER element")
        Return b(pos)
    End Function

    Private Shared Function Tlv(ByVal tag As Byte, ByVal content As Byte()) As Byte()
        Dim head As New List(Of Byte) From {tag}
        If content.Length < 128 Then
            head.Add(CByte(content.Length))
        Else
            head.AddRange({CByte(&H82), CByte(content.Length \ 256), CByte(content.Length Mod 256)})
        End If
        head.AddRange(content)
        Return head.ToArray()
    End Function

    Private Shared Function Slice(ByVal b As Byte(), ByVal start As Integer, ByVal length As Integer) As Byte()
        Dim r(length - 1) As Byte
        Array.Copy(b, start, r, 0, length)
        Return r
    End Function

    Private Shared Function OidText(ByVal b As Byte()) As String
        Dim sb As New StringBuilder((b(0) \ 40).ToString() & "." & (b(0) Mod 40).ToString())
        Dim v As Long = 0
        For i As Integer = 1 To b.Length - 1
            v = v * 128 + (b(i) And 127)
            If b(i) < 128 Then
                sb.Append("." & v.ToString())
                v = 0
            End If
        Next
        Return sb.ToString()
    End Function

    Private Function Respond(ByVal p As Byte(), ByVal peer As IPEndPoint) As Byte()
        Dim s, l, vs, vl, cs, cl, ps, pl As Integer
        ReadTlv(p, 0, s, l)
        ReadTlv(p, s, vs, vl)                              ' version
        ReadTlv(p, vs + vl, cs, cl)                        ' community
        Dim pdu As Byte = ReadTlv(p, cs + cl, ps, pl)
        Dim comm As String = Encoding.ASCII.GetString(p, cs, cl)
        If comm <> community Then
            Log("dropped request from " & peer.ToString() & ": community " & comm)
            Return Nothing
        End If
        If pdu <> &HA0 Then
            Log("dropped request from " & peer.ToString() & ": PDU type " & pdu.ToString("X2") & " is not GetRequest")
            Return Nothing
        End If
        Dim rs, rl, x, xl As Integer
        ReadTlv(p, ps, rs, rl)                             ' request-id
        ReadTlv(p, rs + rl, x, xl)                         ' error-status
        ReadTlv(p, x + xl, x, xl)                          ' error-index
        Dim bs, bl As Integer
        ReadTlv(p, x + xl, bs, bl)                         ' variable bindings
        Dim binds As New List(Of Byte)
        Dim oids As New List(Of String)
        Dim pos As Integer = bs
        While pos < bs + bl
            Dim es, el, os, ol As Integer
            ReadTlv(p, pos, es, el)
            ReadTlv(p, es, os, ol)
            Dim oid As String = OidText(Slice(p, os, ol))
            oids.Add(oid)
            Dim value As Byte()
            If oid = "1.3.6.1.2.1.1.5.0" Then
                value = Tlv(&H4, Encoding.ASCII.GetBytes(hostname))
            ElseIf oid = "1.3.6.1.2.1.2.2.1.6.1" Then
                value = Tlv(&H4, Encoding.ASCII.GetBytes(macAddress))
            Else
                value = Tlv(&H80, New Byte() {})            ' noSuchObject
            End If
            Dim bind As New List(Of Byte)(Tlv(&H6, Slice(p, os, ol)))
            bind.AddRange(value)
            binds.AddRange(Tlv(&H30, bind.ToArray()))
            pos = es + el
        End While
        Log("answered GetRequest from " & peer.ToString() & ": " & String.Join(" ", oids))
        Dim body As New List(Of Byte)(Slice(p, ps, rs + rl - ps))
        body.AddRange({CByte(2), CByte(1), CByte(0), CByte(2), CByte(1), CByte(0)})
        body.AddRange(Tlv(&H30, binds.ToArray()))
        Dim msg As New List(Of Byte)(Slice(p, s, cs + cl - s))
        msg.AddRange(Tlv(&HA2, body.ToArray()))
        Return Tlv(&H30, msg.ToArray())
    End Function
End Class
