Imports System.Drawing

''' <summary>
''' The electric bell on the USB relay's stand-in.
''' </summary>
Public Class RelayTests

    <Fact>
    Public Sub RingAndStopBellSwitchTheRelayAndOnBellAndSpeakerTheRingtoneToo()
        Using relay As New Relay("/dev/ttyUSB91"), c As Controller = Controller.Started(Controller.Devices(1, 1, relay.Port))
            Dim btn As Button = c.Ctl(Of Button)("btnRingOrStopBell")
            ' Two clicks ring the bell and then stop it.
            btn.PerformClick()
            btn.PerformClick()
            Assert.True(Controller.PumpUntil(Function() relay.Commands().Count >= 3))
            Assert.Equal({"relay on", "relay off"}, relay.Commands().Skip(1))

            ' Device type 3 is shown as Bell & Speaker in the device set-up test, and with it the
            ' same button also plays the ringtone.
            c.Set("intBellDeviceType", 3)
            btn.PerformClick()
            Assert.Contains("Media player: playing " & c.Root & "\Audio Files\BellRingtone.wav", c.Output.ToString())
            btn.PerformClick()
            Assert.Contains("Media player: stopped " & c.Root & "\Audio Files\BellRingtone.wav", c.Output.ToString())
            ' The ready line plus four commands makes five lines.
            Assert.True(Controller.PumpUntil(Function() relay.Commands().Count >= 5))
            Assert.Equal({"relay on", "relay off", "relay on", "relay off"}, relay.Commands().Skip(1))
        End Using
    End Sub

    <Fact>
    Public Sub AScheduledBellRingsTheRelayAndTheRingtoneAtItsTimeForItsDuration()
        ' The first bell rings three seconds from now for 2 seconds; the second is four minutes
        ' later and isn't reached.
        Dim dtBell As Date = Now.AddSeconds(3)
        Using relay As New Relay("/dev/ttyUSB92"), c As Controller = Controller.Started(Controller.Devices(3, 1, relay.Port),
                Controller.Bells("Period 1@" & dtBell.ToString("HH:mm:ss") & "^2|Period 2@" & dtBell.AddMinutes(4).ToString("HH:mm:ss") & "^5|"))
            Assert.True(Controller.PumpUntil(Function() relay.Commands().Contains("relay on")))
            Dim dtRang As Date = Now
            ' The ring may start up to a second early or two seconds late.
            Assert.InRange(dtRang, dtBell.AddSeconds(-1), dtBell.AddSeconds(2))
            Assert.Contains("playing " & c.Root & "\Audio Files\BellRingtone.wav", c.Output.ToString())
            Assert.True(Controller.PumpUntil(Function() relay.Commands().Contains("relay off")))
            ' A duration of 2 turns the relay off about 2 seconds after it came on, and 1.5 to 3.5
            ' leaves room for timer and pump delay.
            Assert.InRange(Now.Subtract(dtRang).TotalSeconds, 1.5, 3.5)
            Assert.Contains("stopped " & c.Root & "\Audio Files\BellRingtone.wav", c.Output.ToString())
            ' Once the ring is over, the status names the following bell.
            Assert.Contains("Next bell time: " & dtBell.AddMinutes(4).ToString("HH:mm:ss"), c.Status())
        End Using
    End Sub

    <Fact>
    Public Sub ABellOfNoDurationEndsTheRingBeforeIt()
        ' P1 rings from 3 s for 30 s, and P2 at 5 s has duration 0; the relay must go off within
        ' 5000 of coming on, long before P1's 30 seconds end, so P2 is what ends the ring.
        Using relay As New Relay("/dev/ttyUSB96"), c As Controller = Controller.Started(Controller.Devices(3, 1, relay.Port),
                Controller.Bells("P1@" & Controller.At(3) & "^30|P2@" & Controller.At(5) & "^0|P3@" & Controller.At(240) & "^5|"))
            Assert.True(Controller.PumpUntil(Function() relay.Commands().Contains("relay on")))
            Assert.True(Controller.PumpUntil(Function() relay.Commands().Contains("relay off"), 5000))
            Assert.Contains("stopped " & c.Root & "\Audio Files\BellRingtone.wav", c.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub PausingTheTimetableWhileABellRingsEndsTheRing()
        Using relay As New Relay("/dev/ttyUSB95"), c As Controller = Controller.Started(Controller.Devices(3, 1, relay.Port), Controller.Users,
                Controller.Bells("P1@" & Controller.At(3) & "^8|P2@" & Controller.At(240) & "^5|"))
            Assert.True(Controller.PumpUntil(Function() relay.Commands().Contains("relay on")))
            ' Pausing asks for a login, and this answer is queued for it.
            c.Answer("teacher/chalk")
            c.Ctl(Of Button)("btnPauseOrResumeTimetable").PerformClick()
            Assert.Contains("* The bell timetable is paused by teacher", c.Status())
            ' P1 would ring for 8 seconds, so going off within 2000 shows that the pause ended the
            ' ring.
            Assert.True(Controller.PumpUntil(Function() relay.Commands().Contains("relay off"), 2000))
            Assert.Contains("stopped " & c.Root & "\Audio Files\BellRingtone.wav", c.Output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub UnpluggingAndPluggingTheRelayIsReportedAndShown()
        Using relay As New Relay("/dev/ttyUSB93", blnPlugIn:=False),
              c As Controller = Controller.Started(Controller.Devices(1, 1, relay.Port), {"INSERT INTO Alarm (Alarm_Name, IsBell_Alarm, Alarm_Pattern) VALUES ('Fire', 1, '3+1|#2')"})
            Dim btn As Button = c.Ctl(Of Button)("btnRingOrStopBell")
            Assert.Contains("* USB relay is Not connnected.", c.Status())
            Assert.Equal("Bell Alarm Fault", c.Ctl(Of Label)("lblAlarmWarning").Text)
            Assert.False(btn.Enabled)
            Assert.Equal(Color.FromArgb(255, 0, 0), c.Light())

            ' Plugged in: Windows tells the window of the device's arrival.
            relay.PlugIn()
            ' 0x219 is WM_DEVICECHANGE and 0x8000 is its device-arrival code; WndProc is called
            ' directly with the message.
            Dim m As Message = Message.Create(c.Form.Handle, &H219, New IntPtr(&H8000), IntPtr.Zero)
            c.Call("WndProc", m)
            Assert.Contains("USB relay is connnected.", c.Status())
            Assert.Equal("", c.Ctl(Of Label)("lblAlarmWarning").Text)
            Assert.True(btn.Enabled)
            Assert.Equal(Color.FromArgb(0, 160, 0), c.Light())

            ' Unplugged: the relay check finds it gone.
            relay.Unplug()
            Dim tmrRelay As System.Windows.Forms.Timer = CType(c.Get("RelayCheckingTimer"), System.Windows.Forms.Timer)
            ' A short interval makes the relay check run soon rather than after its usual period.
            tmrRelay.Interval = 100
            Assert.True(Controller.PumpUntil(Function() Not btn.Enabled))
            Assert.EndsWith("* USB relay is Not connnected." & vbLf & "---------------------------------------------------------------------------------", c.Status())
            Assert.Equal("Bell Alarm Fault", c.Ctl(Of Label)("lblAlarmWarning").Text)
            Assert.Equal(Color.FromArgb(255, 0, 0), c.Light())
            ' After the check runs, it sets the interval back to 10000.
            Assert.Equal(10000, tmrRelay.Interval)
        End Using
    End Sub
End Class
