Imports System.IO
Imports System.Net
Imports System.Threading
Imports Xunit

''' <summary>
''' The runs reach the stand-ins in stubs/, which log each call to the file named by STANDIN_LOG.
''' </summary>
Public Class RunTests

    ''' <summary>
    ''' GetTempFileName creates the file, and the constructor deletes it, so the log exists only
    ''' once something has been logged during this test.
    ''' </summary>
    Private ReadOnly _log As String = Path.GetTempFileName()

    Public Sub New()
        File.Delete(_log)
        Environment.SetEnvironmentVariable("STANDIN_LOG", _log)
    End Sub

    ''' <summary>
    ''' Schedules one scenario at the current moment, runs it and returns it, so callers can inspect
    ''' Done and Enabled afterwards; path stays Nothing unless given.
    ''' </summary>
    Private Shared Function Go(ByVal action As Scenario.EAction, Optional ByVal force As Boolean = False, Optional ByVal type As Scenario.EDate = Scenario.EDate.Now, Optional ByVal enabled As Boolean = True, Optional ByVal path As String = Nothing) As Scenario
        Dim item As New Scenario(New Scenario.TDate(type, New Scenario.TTime(DateTime.Now)), force, action, path) With {.Enabled = enabled}
        item.Go()
        Return item
    End Function

    ''' <summary>
    ''' Polls up to 100 times at 100 ms, about ten seconds, and then returns quietly, leaving the
    ''' caller's assertion to report the failure.
    ''' </summary>
    Private Shared Sub WaitUntil(ByVal done As Func(Of Boolean))
        For i As Integer = 1 To 100
            If done() Then Return
            Thread.Sleep(100)
        Next
    End Sub

    Private Function WaitForLog(ByVal text As String) As String
        WaitUntil(Function() File.Exists(_log) AndAlso File.ReadAllText(_log).Contains(text))
        Return If(File.Exists(_log), File.ReadAllText(_log), "")
    End Function

    <Fact>
    Public Sub StartProgramRunsTheProgram()
        Dim script As String = _log & ".sh", mark As String = _log & ".mark"
        ' The script only touches the mark file, and chmod makes it directly executable, so the
        ' mark appearing proves the program was started.
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "touch '" & mark & "'" & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
        Go(Scenario.EAction.StartProgram, path:=script)
        WaitUntil(Function() File.Exists(mark))
        Assert.True(File.Exists(mark))
    End Sub

    <Fact>
    Public Sub LocalActionsReachTheSystem()
        Go(Scenario.EAction.Shutdown, force:=True)
        Dim log As String = WaitForLog("ExitWindowsEx 5 0")
        Assert.Contains("ExitWindowsEx 5 0", log)
        ' IndexOf returns -1 when the privilege call is missing, so InRange requires it to be
        ' logged and logged before ExitWindowsEx 5 0, which is Shutdown 1 plus Force 4.
        Assert.InRange(log.IndexOf("AdjustTokenPrivileges"), 0, log.IndexOf("ExitWindowsEx 5 0"))
        Go(Scenario.EAction.Lock)
        Assert.Contains("LockWorkStation", WaitForLog("LockWorkStation"))
        Go(Scenario.EAction.Hibernate)
        Assert.Contains("SetSuspendState 1 0 0", WaitForLog("SetSuspendState"))
    End Sub

    <Fact>
    Public Sub RemoteRestartRunsShutdownOnItsMachine()
        Dim remote As New Scenario.TRemote("pc7", "admin", New NetworkCredential("", "s3cret").SecurePassword)
        Dim item As New Scenario(New Scenario.TDate(Scenario.EDate.Now, New Scenario.TTime(DateTime.Now)), False, Scenario.EAction.Restart, remote) With {.Enabled = True}
        item.Go()
        ' The expected line shows that a remote restart runs shutdown /r /t 0 through WMI on the
        ' named machine under the given user.
        Assert.Contains("Win32_Process.Create \\pc7\ROOT\CIMV2 admin shutdown /r /t 0" & Environment.NewLine, WaitForLog("Win32_Process.Create"))
    End Sub

    <Fact>
    Public Sub DisabledOneTimeAndBrokenScenarios()
        Go(Scenario.EAction.Lock, enabled:=False)
        Assert.True(Go(Scenario.EAction.Lock, type:=Scenario.EDate.OneTime).Done)
        Dim broken As Scenario = Go(Scenario.EAction.StartProgram)
        WaitUntil(Function() Not broken.Enabled)
        Assert.False(broken.Enabled)
        Assert.True(broken.Done)
        ' Only the one-time Lock may log: the disabled Lock and the pathless StartProgram add
        ' nothing, so the log holds exactly one line.
        Assert.Single(WaitForLog("LockWorkStation").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
    End Sub

End Class
