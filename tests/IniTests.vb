Imports System.IO
Imports Xunit

Public Class IniTests

    <Fact>
    Sub J15_ReadsWritesAndDefaultsOfAnIniFile()
        InRunFolder()
        File.Delete("c:\sonda\J15.ini")
        Dim ini As New INIFiles("c:\sonda\J15.ini")
        Assert.Equal("none", ini.GetString("S", "K", "none"))
        Assert.Equal(7, ini.GetInteger("S", "N", 7))
        Assert.True(ini.GetBoolean("S", "B", True))
        ini.WriteString("S", "K", "  first ")
        ini.WriteInteger("S", "N", 42)
        ini.WriteBoolean("S", "B", False)
        ini.WriteString("s", "k", "second")
        Assert.Equal("second", ini.GetString("S", "K", "none"))
        Assert.Equal("none", ini.GetString("S", "missing", "none"))
        Assert.Equal("none", ini.GetString("T", "K", "none"))
        Assert.Equal(42, ini.GetInteger("S", "N", 7))
        Assert.False(ini.GetBoolean("S", "B", True))
        ini.WriteBoolean("S", "B", True)
        Assert.True(ini.GetBoolean("S", "B", False))
        Assert.Equal({"[S]", "K=second", "N=42", "B=-1"}, File.ReadAllLines("c:\sonda\J15.ini"))
        ini.WriteStringTo("J15", "T", "K", " to ")
        ini.WriteIntegerTo("J15", "T", "N", 5)
        Assert.Equal("to", ini.GetStringFrom("J15", "t", "K", "none"))
        Assert.Equal(5, ini.GetIntegerFrom("J15", "T", "n", 0))
        Assert.Equal(0, ini.GetIntegerFrom("J15", "T", "missing", 0))
    End Sub

    <Fact>
    Sub J15_CountersAddAndReset()
        InRunFolder()
        VARS.INI.counterReset("J15_COUNT")
        VARS.INI.counterAdd("J15_COUNT")
        VARS.INI.counterAdd("j15_count")
        Assert.Equal(2, Counter("J15_COUNT"))
        VARS.INI.counterReset("J15_COUNT")
        Assert.Equal(0, Counter("J15_COUNT"))
    End Sub

    <Fact>
    Sub J17_DiscoverAddsTheMacOfEachInterface()
        Dim before As Integer = VARS.MAC.Count
        VARS.INI.Discover()
        Dim expected As List(Of String) = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces() _
            .Select(Function(n) n.GetPhysicalAddress().ToString()).Where(Function(a) a <> "") _
            .Select(Function(a) String.Join(":", Enumerable.Range(0, 6).Select(Function(i) a.Substring(2 * i, 2)))).ToList()
        Assert.NotEmpty(expected)
        Assert.Equal(expected, VARS.MAC.Cast(Of String)().Skip(before))
    End Sub

End Class
