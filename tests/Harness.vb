' Runs the tests as the program runs: in the run folder of stubs/run, on a Form1 made and shown.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Harness

    Sub InRunFolder()
        Directory.SetCurrentDirectory(Environment.GetEnvironmentVariable("KILLALOT_RUN"))
    End Sub

    Function Start() As Form1
        InRunFolder()
        Dim f As New Form1()
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ' Calls one of Form1's private handlers as its timer, button or event would.
    Sub Handler(ByVal f As Form1, ByVal name As String)
        Dim m As MethodInfo = GetType(Form1).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic)
        m.Invoke(f, If(m.GetParameters().Length = 0, Nothing, New Object() {f, EventArgs.Empty}))
    End Sub

    Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal ms As Integer = 5000) As Boolean
        Dim until As Date = Now.AddMilliseconds(ms)
        While Not condition()
            If Now > until Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return True
    End Function

    Function Counter(ByVal id As String) As Integer
        Return VARS.INI.GetIntegerFrom("COUNTER", "COUNTER", id, 0)
    End Function

    ' A process that Windows would list under the image name given (a copy of sleep so named).
    Function StartProcess(ByVal image As String) As Process
        Directory.CreateDirectory("procs")
        If Not File.Exists(Path.Combine("procs", image)) Then File.Copy("/bin/sleep", Path.Combine("procs", image))
        Dim info As New ProcessStartInfo(Path.GetFullPath(Path.Combine("procs", image)), "60")
        info.UseShellExecute = False
        Return Process.Start(info)
    End Function

End Module
