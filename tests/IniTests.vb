Imports System.IO
Imports Xunit

Public Class IniTests

    <Fact>
    Sub ReadsWritesAndDefaultsOfAnIniFile()
        InRunFolder()
        File.Delete("c:\sonda\IniTest.ini")
        ' The file is deleted first, so each getter returns its default.
        Dim ini As New INIFiles("c:\sonda\IniTest.ini")
        Assert.Equal("none", ini.GetString("S", "K", "none"))
        Assert.Equal(7, ini.GetInteger("S", "N", 7))
        Assert.True(ini.GetBoolean("S", "B", True))
        ini.WriteString("S", "K", "  first ")
        ini.WriteInteger("S", "N", 42)
        ini.WriteBoolean("S", "B", False)
        ' A lower-case section and key reach the same entry: the later value replaces the first,
        ' and no second K line appears.
        ini.WriteString("s", "k", "second")
        Assert.Equal("second", ini.GetString("S", "K", "none"))
        Assert.Equal("none", ini.GetString("S", "missing", "none"))
        Assert.Equal("none", ini.GetString("T", "K", "none"))
        Assert.Equal(42, ini.GetInteger("S", "N", 7))
        Assert.False(ini.GetBoolean("S", "B", True))
        ini.WriteBoolean("S", "B", True)
        Assert.True(ini.GetBoolean("S", "B", False))
        ' True is stored as -1, the value of CInt(True) in VB.
        Assert.Equal({"[S]", "K=second", "N=42", "B=-1"}, File.ReadAllLines("c:\sonda\IniTest.ini"))
        ini.WriteStringTo("IniTest", "T", "K", " to ")
        ini.WriteIntegerTo("IniTest", "T", "N", 5)
        ' Spaces around a value are dropped on read, and section and key match without regard to
        ' case.
        Assert.Equal("to", ini.GetStringFrom("IniTest", "t", "K", "none"))
        Assert.Equal(5, ini.GetIntegerFrom("IniTest", "T", "n", 0))
        Assert.Equal(0, ini.GetIntegerFrom("IniTest", "T", "missing", 0))
    End Sub

    <Fact>
    Sub CountersAddAndReset()
        InRunFolder()
        ' Reset first, so the count starts from 0; the lower-case id adds to the same counter,
        ' giving 2.
        VARS.INI.counterReset("IniTest_COUNT")
        VARS.INI.counterAdd("IniTest_COUNT")
        VARS.INI.counterAdd("initest_count")
        Assert.Equal(2, Counter("IniTest_COUNT"))
        VARS.INI.counterReset("IniTest_COUNT")
        Assert.Equal(0, Counter("IniTest_COUNT"))
    End Sub

    <Fact>
    Sub DiscoverAddsTheMacOfEachInterface()
        ' VARS.MAC is shared, so only the entries after its old count are compared.
        Dim before As Integer = VARS.MAC.Count
        VARS.INI.Discover()
        ' PhysicalAddress gives 12 hex digits, for example 001A2B3C4D5E, which become
        ' 00:1A:2B:3C:4D:5E; empty addresses are skipped, and the order must match.
        Dim expected As List(Of String) = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces() _
            .Select(Function(n) n.GetPhysicalAddress().ToString()).Where(Function(a) a <> "") _
            .Select(Function(a) String.Join(":", Enumerable.Range(0, 6).Select(Function(i) a.Substring(2 * i, 2)))).ToList()
        Assert.NotEmpty(expected)
        Assert.Equal(expected, VARS.MAC.Cast(Of String)().Skip(before))
    End Sub

End Class
