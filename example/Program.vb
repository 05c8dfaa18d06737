Imports System.IO
Imports System.Security
Imports System.Threading

' Schedules a program to start now, a lock and a remote restart, saves them, loads them back and
' runs them. Usage: Example.exe <program path>
Module Program

    Sub Main(ByVal args() As String)
        Dim now As New Scenario.TDate(Scenario.EDate.Now, New Scenario.TTime(DateTime.Now))
        Dim password As New SecureString()
        For Each c As Char In "secret"
            password.AppendChar(c)
        Next

        Dim list As New Scenarios()
        list.Add(New Scenario(now, False, Scenario.EAction.StartProgram, args(0)))
        list.Add(New Scenario(now, False, Scenario.EAction.Lock))
        list.Add(New Scenario(now, True, Scenario.EAction.Restart, New Scenario.TRemote("office-pc", "admin", password)))

        Dim file As String = Path.Combine(Path.GetTempPath(), "scenarios.xml")
        list.SaveData(file)
        Dim loaded As New Scenarios()
        loaded.LoadData(file)

        For Each item As Scenario In loaded.GetScenarios()
            Console.WriteLine("{0}: {1} at {2}", item.MachineName, item.Action, item.TheDate)
            item.Enabled = True
            item.Go()
        Next
        Thread.Sleep(2000)
    End Sub

End Module
