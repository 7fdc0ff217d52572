Option Strict On
Option Explicit On

Imports System.IO
Imports Xunit
Imports com.sap.bi.et.wad.BexWebApplicationDesigner

Public Class LaunchTests
    Private Const cSystem As String = "SYSTEM=BW1" & vbLf & "BEX_APPS_ACCESS=X" & vbLf
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own fresh HOME under the
    ''' temp folder.
    ''' </summary>
    Private ReadOnly mstrHome As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Under mono, ApplicationData lies in HOME/.config, so this is the program's BEx folder with a
    ''' trailing slash. Creating Trace first lets Run list it before any start.
    ''' </summary>
    Private ReadOnly mstrBEx As String = Directory.CreateDirectory(mstrHome & "/.config/BEx/Trace").Parent.FullName & "/"

    ' Runs the program in this test's HOME until it ends, reaches its main window or a message, or 10 s pass.
    Private Function Run(strSystem As String, Optional strVariable As String = "BEXWAD_SYSTEM") As String
        File.WriteAllText(mstrHome & "/sys", strSystem)
        ' Old traces are removed so the result holds only this run's output.
        Array.ForEach(Directory.GetFiles(mstrBEx & "Trace", "*.trc"), AddressOf File.Delete)
        Dim fnTrace = Function() String.Concat(Directory.GetFiles(mstrBEx & "Trace", "*.trc").Select(AddressOf File.ReadAllText))
        ' env sets HOME and points the named variable at the sys file; any other name leaves
        ' BEXWAD_SYSTEM unset.
        Dim objProcess As Process = Process.Start("env", "HOME=" & mstrHome & " " & strVariable & "=" & mstrHome & "/sys mono " & GetType(Launch).Assembly.Location)
        ' 100 tries of 100 ms each give the 10 s limit.
        For intTry As Integer = 1 To 100
            If objProcess.WaitForExit(100) OrElse Text.RegularExpressions.Regex.IsMatch(fnTrace(), "Post Init Settings|Message:") Then Exit For
        Next
        If Not objProcess.HasExited Then objProcess.Kill()
        Return fnTrace()
    End Function

    <Fact>
    Public Sub LoggedOnThenDisconnectedStartWithRegistrySettings()
        Dim strTrace As String = Run(cSystem & "BEX_SUPPORTED=X,BEXWAD" & vbLf & "METADATA_TIMESTAMP=20261201")
        Assert.Contains("Connected. System: BW1", strTrace)
        Assert.Contains("Post Init Settings", strTrace)
        Assert.Equal("20261201", File.ReadAllText(mstrBEx & "WADMetadata.tsp"))
        ' Mono keeps HKEY_CURRENT_USER in files under HOME/.mono/registry; this key path is the
        ' one RegistryGet reads for section WAD.
        File.WriteAllText(Directory.CreateDirectory(mstrHome & "/.mono/registry/CurrentUser/software/bex/wad").FullName & "/values.xml",
            "<values><value name=""WorkDisconected"" type=""string"">YES</value><value name=""TraceLevel"" type=""string"">Warning</value>" &
            "<value name=""CleanUpTrace"" type=""string"">YES</value><value name=""CleanUpScratch"" type=""string"">YES</value></values>")
        File.WriteAllText(mstrBEx & "Trace/old.log", "")
        File.WriteAllText(Directory.CreateDirectory(mstrBEx & "Scratch").FullName & "/old.tmp", "")
        ' Warning filters out every Info push, so the trace stays empty; with no marker to find,
        ' Run waits for the exit or the timeout.
        Assert.Equal("", Run(""))
        ' CleanUpTrace removed old.log and kept only the current trace.
        Assert.EndsWith(".trc", Directory.GetFiles(mstrBEx & "Trace").Single())
        Assert.Empty(Directory.GetFiles(mstrBEx & "Scratch"))
    End Sub

    <Theory>
    <InlineData("", "$ Prepare launched")>
    <InlineData("", "$ Prepare launched Logon", "BEXWAD_NOLOGON")>
    <InlineData(cSystem & "BEX_SUPPORTED=BEXANALYZER", "Connected. System: BW1")>
    <InlineData("SYSTEM=BW1" & vbLf & "B4H_WAD_MODE=NotOperative" & vbLf & "TEXT_X68=No B4H", "Message: No B4H")>
    Public Sub StartStopsBeforeTheMainWindow(strSystem As String, strExpected As String, Optional strVariable As String = "BEXWAD_SYSTEM")
        Dim strTrace As String = Run(strSystem, strVariable)
        Assert.Contains(strExpected, strTrace)
        Assert.DoesNotContain("Post Init Settings", strTrace)
    End Sub
End Class
