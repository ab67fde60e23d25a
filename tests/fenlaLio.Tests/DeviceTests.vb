''' <summary>
''' Audio checks, the Ring Bell / Stop Bell button and the window's own rules.
''' </summary>
Public Class DeviceTests

    <Fact>
    Public Sub AudioChecksFindTheInstalledFilesAndReportEachMissingOne()
        ' No database and no Start here: only the Audio Files and Image Files copied into the
        ' test's own folder are used.
        Using c As New Controller()
            Dim strAudio As String = Path.Combine(c.Root, "Audio Files")
            Assert.True(CBool(c.Call("CheckRingtonAudioFile")))
            Assert.Equal(0, c.Call("CheckAlarmAudioFile"))

            ' Without BellRingtone.wav the ringtone check fails.
            File.Delete(Path.Combine(strAudio, "BellRingtone.wav"))
            Assert.False(CBool(c.Call("CheckRingtonAudioFile")))

            ' Files are moved into Root, not deleted, so they can be put back further down.
            File.Move(Path.Combine(strAudio, "Fire-Alarm.wav"), Path.Combine(c.Root, "Fire-Alarm.wav"))
            ' Expected codes: Fire-Alarm.wav alone missing gives 2, Fire and Lockdown both missing
            ' give 4, Lockdown alone missing gives 3, and no Audio Files folder at all gives 1.
            Assert.Equal(2, c.Call("CheckAlarmAudioFile"))
            File.Move(Path.Combine(strAudio, "Lockdown-Alarm.wav"), Path.Combine(c.Root, "Lockdown-Alarm.wav"))
            Assert.Equal(4, c.Call("CheckAlarmAudioFile"))
            File.Move(Path.Combine(c.Root, "Fire-Alarm.wav"), Path.Combine(strAudio, "Fire-Alarm.wav"))
            Assert.Equal(3, c.Call("CheckAlarmAudioFile"))
            Directory.Delete(strAudio, True)
            Assert.Equal(1, c.Call("CheckAlarmAudioFile"))
        End Using
    End Sub

    <Fact>
    Public Sub RingAndStopBellOnTheAudioSpeakerPlaysAndStopsTheRingtone()
        Using c As New Controller()
            ' The device type is set directly because Start, which reads it from the database,
            ' never runs here.
            c.Set("intBellDeviceType", 2)
            Dim btn As Button = c.Ctl(Of Button)("btnRingOrStopBell")
            ' PerformClick runs the handler at once, so the output can be checked with no pumping.
            btn.PerformClick()
            Assert.Contains("Media player: playing " & c.Root & "\Audio Files\BellRingtone.wav", c.Output.ToString())
            Assert.Equal("Stop Bell", btn.Text)
            btn.PerformClick()
            Assert.Contains("Media player: stopped " & c.Root & "\Audio Files\BellRingtone.wav", c.Output.ToString())
            Assert.Equal("Ring Bell", btn.Text)
            Assert.Contains("User stopped bell manually.", c.Log())
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWindowOtherThanByExitIsRefused()
        Using c As New Controller()
            ' The form refuses to close and shows a message box, which the 50 ms Answerer timer
            ' answers with OK while Pump runs.
            c.Form.Close()
            Controller.Pump(300)
            Assert.Contains("Please select the exit Controller button if you are going to exit the program.", c.Seen)
            Assert.False(c.Form.IsDisposed)
            Assert.True(c.Form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub LicenceStatementGoesToTheSchoolNameLabelFrom25Characters()
        Using c As New Controller()
            ' "Hill Primary" has 12 characters and stays in the licence label; the 28-character
            ' name below is moved to lblSchoolName instead.
            c.Call("SetLicenseStatementInForm", "Hill Primary")
            Assert.Equal("Licensed to: Hill Primary", c.Ctl(Of Label)("lblLicenseStatement").Text)
            Assert.False(c.Ctl(Of Label)("lblSchoolName").Visible)

            c.Call("SetLicenseStatementInForm", "Hill Primary School Southend")
            Assert.Equal("Licensed to: ", c.Ctl(Of Label)("lblLicenseStatement").Text)
            Assert.Equal("Hill Primary School Southend", c.Ctl(Of Label)("lblSchoolName").Text)
            Assert.True(c.Ctl(Of Label)("lblSchoolName").Visible)
        End Using
    End Sub
End Class
