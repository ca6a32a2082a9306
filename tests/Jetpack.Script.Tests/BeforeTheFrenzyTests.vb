''' <summary>
''' The mod as a new player finds it: a fresh INI, the jetpack locked until the kill frenzy is passed.
''' </summary>
Public Class BeforeTheFrenzyTests

    ''' <summary>
    ''' With no INI given, the first load writes the defaults, and Setting reads them back from the
    ''' file the script wrote.
    ''' </summary>
    <Fact>
    Public Sub LoadWritesTheDefaultsAndReadsChangedHotkeys()
        Using run As New GameRun()
            Assert.Contains("console: Jetpack mod v1.1 by", run.Load())
            Assert.Equal("J", run.Setting("hkEquipJetpack"))
            Assert.Equal("ShiftKey", run.Setting("hkGoUp"))
            Assert.Equal("4", run.Setting("starsToSendJetpackCops"))
            ' Setting returns Nothing for an absent key, so an empty string means haveJetpack was
            ' written with an empty value.
            Assert.Equal("", run.Setting("haveJetpack"))
        End Using

        Using run As New GameRun("[hotkeys]" & vbLf & "hkEquipJetpack=K" & vbLf)
            run.Load()
            ' With the hotkey rebound to K, J must no longer bring up the frenzy message, and K
            ' must.
            Assert.DoesNotContain("kill frenzy first", run.Play("key J", "wait 200", "state"))
            Assert.Contains("You need to make the kill frenzy first", run.Play("key K", "wait 200", "state"))
            Assert.Equal("K", run.Setting("hkEquipJetpack"))
        End Using

        ' A value that names no key leaves the default in force.
        Using run As New GameRun("[hotkeys]" & vbLf & "hkEquipJetpack=NoSuchKey" & vbLf)
            run.Load()
            Assert.Contains("You need to make the kill frenzy first", run.Play("key J", "wait 200", "state"))
        End Using
    End Sub

    <Fact>
    Public Sub EquipBeforeTheFrenzyAsksForTheFrenzy()
        Using run As New GameRun()
            run.Load()
            ' Play waits for its own end marker, so state holds only what this key press and its
            ' wait printed.
            Dim state As String = run.Play("key J", "wait 500", "state")
            Assert.Contains("You need to make the kill frenzy first. Find the J...", state)
            Assert.DoesNotContain("carries jp_base", state)
        End Using
    End Sub

    <Fact>
    Public Sub FrenzyFailsWhenItsTimeRunsOut()
        Using run As New GameRun()
            run.Load()
            Dim started As String = run.Play("move -180 420 1", "wait 4000", "state")
            Assert.Contains("Kill frenzy! Destroy 5 cop vehicles in 60s", started)
            Assert.Contains("Vehicles to destroy: 5", started)
            Assert.Matches("player at .* carries jp_base", started)
            ' The frenzy started within the first 4000 ms, and 55000 more brings that to 59 s of
            ' its 60 s. PlayUntil then checks once a second, up to 10 more times, for the failure
            ' line.
            run.Play("wait 55000")
            Assert.Contains("Frenzy failed...", run.PlayUntil("Frenzy failed...", 10, "wait 1000", "state"))
            Dim ended As String = run.Play("wait 500", "state")
            Assert.DoesNotContain("Time left", ended)
            ' Once the frenzy fails, jp_base is no longer carried and no jetpack is recorded in
            ' the INI.
            Assert.DoesNotContain("carries jp_base", ended)
            Assert.Equal("", run.Setting("haveJetpack"))
        End Using
    End Sub

End Class
