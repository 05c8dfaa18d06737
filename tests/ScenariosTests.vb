Imports System.IO
Imports System.Net
Imports Xunit

Public Class ScenariosTests

    ''' <summary>
    ''' A shared fixture that every test reuses as is, both for scheduling and to compare loaded
    ''' times against.
    ''' </summary>
    Private Shared ReadOnly Daily As New Scenario.TDate(Scenario.EDate.Daily, New Scenario.TTime(8, 30, 0, 15, 12, 2026))

    <Fact>
    Public Sub AddKeepsOneOfTheSameScenarioAndRemoveTakesItOut()
        Dim list As New Scenarios()
        Dim item As New Scenario(Daily, False, Scenario.EAction.Lock)
        list.Add(item)
        ' Adding the same instance twice still leaves a single entry.
        list.Add(item)
        Assert.Single(list.GetScenarios())
        list.Remove(item)
        Assert.Empty(list.GetScenarios())
    End Sub

    <Fact>
    Public Sub SavesAndLoadsScenariosWithAnEncryptedPassword()
        Dim file As String = Path.GetTempFileName()
        Dim list As New Scenarios()
        list.Add(New Scenario(Daily, False, Scenario.EAction.StartProgram, "/bin/true") With {.Enabled = True})
        list.Add(New Scenario(Daily, True, Scenario.EAction.Restart, New Scenario.TRemote("pc7", "admin", New NetworkCredential("", "s3cret").SecurePassword)))
        list.SaveData(file)
        ' The password must not be written in plain text to the file.
        Assert.DoesNotContain("s3cret", System.IO.File.ReadAllText(file))

        Dim loaded As New Scenarios()
        loaded.LoadData(file)
        ' Scenarios load back in the order they were added, local at index 0 and remote at index
        ' 1.
        Dim local As Scenario = loaded.GetScenarios()(0), remote As Scenario = loaded.GetScenarios()(1)
        Assert.Equal(2, loaded.GetScenarios().Count)
        Assert.True(local.Enabled AndAlso Not local.IsRemote AndAlso local.TheDate.Time = Daily.Time)
        Assert.Equal(Scenario.EDate.Daily, local.TheDate.Type)
        Assert.Equal("/bin/true", local.ProgramPath)
        Assert.True(remote.IsRemote AndAlso remote.Force AndAlso remote.Action = Scenario.EAction.Restart)
        Assert.Equal("pc7", remote.MachineName)
        Assert.Equal("admin", remote.Remote.UserName)
        ' After loading, Remote.Password holds the encrypted text, so Misc.Decrypt is needed to
        ' get the SecureString back, and this works only for the same Windows user.
        Assert.Equal("s3cret", New NetworkCredential("", Misc.Decrypt(remote.Remote.Password)).Password)

        ' Loading a missing file neither throws nor clears the list, so the two loaded scenarios
        ' remain.
        loaded.LoadData(file & ".missing")
        Assert.Equal(2, loaded.GetScenarios().Count)
    End Sub

End Class
