''' <summary>
''' The shared helpers of vbLib and EnvironmentChange.
''' </summary>
Public Class LibTests
    <Fact>
    Public Sub SetEnvTimeWritesTheAmPmPlaceAsWindowsReadsIt()
        ' iTimePrefix is read back directly from the current user's International key: 1 when the
        ' AM/PM marker goes before the time, 0 when it goes after.
        SetEnvTime(False, ":", "hh:mm:ss tt", EnvAMPM.Before, True)
        Assert.Equal("1", Registry.GetValue("HKEY_CURRENT_USER\Control Panel\International", "iTimePrefix", Nothing))
        SetEnvTime(False, ":", "hh:mm:ss tt", EnvAMPM.After, True)
        Assert.Equal("0", Registry.GetValue("HKEY_CURRENT_USER\Control Panel\International", "iTimePrefix", Nothing))
    End Sub

    <Fact>
    Public Sub YNCharToBooleanReadsTheLetter()
        Assert.True(YNCharToBoolean("Y"))
        Assert.False(YNCharToBoolean("N"))
    End Sub

    <Fact>
    Public Sub AnSqlPasswordDecryptsToItselfWhateverItsCharactersAndLength()
        ' A leading + and a twenty-character text must both survive the round trip.
        Assert.Equal("+abc", decryptSQLPwd(encryptSQLPwd("+abc")))
        Assert.Equal("a password of twenty", decryptSQLPwd(encryptSQLPwd("a password of twenty")))
    End Sub

    <Fact>
    Public Sub ExecuteAndWaitProcessReturnsAnOutputLargerThanThePipeHolds()
        ' seq 100000 prints 588,895 bytes. The call runs on a task, so a stalled read fails the
        ' 30-second wait instead of hanging the run.
        Dim run As Task(Of String) = Task.Run(Function() ExecuteAndWaitProcess("seq", "100000"))
        Assert.True(run.Wait(30000))
        Assert.EndsWith(vbLf & "100000" & vbLf, run.Result)
    End Sub

    <Fact>
    Public Sub TheRemoteSupportIdIsNothingWhereThatProgramIsNotInstalled()
        Assert.Null(getTeamViewerUserCode())
    End Sub
End Class
