Imports System.Drawing

''' <summary>
''' Timetable pauses, drills, emergency alarms and All-Clear.
''' </summary>
Public Class AlarmTests

    Private Shared Function Rings(ByVal relay As Relay) As Integer
        Return relay.Commands().Where(Function(s) s = "relay on").Count()
    End Function

    <Fact>
    Public Sub PausingTheTimetableAsksForALoginAndResumingSchedulesTheNextBell()
        ' Each test in this class gives its relay a different port name. Items set at
        ' Controller.At(240) only have to be scheduled, while the drills set at At(2) or At(3) in
        ' later tests are expected to run before the test ends.
        Using relay As New Relay("/dev/ttyUSB81"),
              c As Controller = Controller.Started(Controller.Devices(1, 1, relay.Port), Controller.Users, Controller.Bells("P1@" & Controller.At(240) & "^5|"))
            Dim btn As Button = c.Ctl(Of Button)("btnPauseOrResumeTimetable")
            ' The answer set before a click is what the login prompt gets; a cancelled login must
            ' leave the timetable running, so the scheduling timer stays enabled.
            c.Answer("Cancel")
            btn.PerformClick()
            Assert.Contains("Login to pause the bell timetable is cancelled or failed.", c.Status())
            Assert.True(c.Timer("BellSchedulingTimer").Enabled)

            ' A successful login pauses the timetable: the scheduling timer stops, the button
            ' turns to its resume text and the light turns yellow (255,255,0).
            c.Answer("teacher/chalk")
            btn.PerformClick()
            Assert.Contains("* The bell timetable is paused by teacher", c.Status())
            Assert.False(c.Timer("BellSchedulingTimer").Enabled)
            Assert.Equal("Resume Bell Timetable", btn.Text)
            Assert.Equal(Color.FromArgb(255, 255, 0), c.Light())

            ' Resuming takes no answer and puts the timer and button text back as they were before
            ' the pause.
            btn.PerformClick()
            Assert.Equal("Class bell timetable is resumed.", c.LastStatus())
            Assert.True(c.Timer("BellSchedulingTimer").Enabled)
            Assert.Equal("Pause Bell Timetable", btn.Text)

            ' A drill running: the timetable pauses without a login and cannot be resumed by hand.
            c.Set("blnDrillIsRunning", True)
            ' While a drill is flagged as running, the first click pauses without any prompt and
            ' the second click is refused, so the button keeps its resume text.
            btn.PerformClick()
            Assert.Contains("* The bell timetable is paused for running an alarm drill.", c.Status())
            btn.PerformClick()
            Assert.Contains("* An alarm drill is running. The class bell timetable cannot be resumed until the drill is finished or cancelled.", c.Status())
            Assert.Equal("Resume Bell Timetable", btn.Text)
            ' Two logins in all: the cancelled one at the first click and the successful one at
            ' the second; the resume and both clicks during the drill asked for none.
            Assert.Equal(2, c.Logins)
        End Using
    End Sub

    <Fact>
    Public Sub ABellDrillPausesTheTimetableRingsItsLoopsThenAllClearAndTheTimetableResumes()
        Using relay As New Relay("/dev/ttyUSB82"),
              c As Controller = Controller.Started(Controller.Devices(1, 1, relay.Port), Controller.Alarms, Controller.Bells("P1@" & Controller.At(240) & "^5|"),
                                                   Controller.Drills(True, "1^Fire@" & Controller.At(3) & "~All Clear@" & Controller.At(10)))
            ' The Fire drill at At(3) runs by itself; the timetable must already be paused for it
            ' when its end is reported.
            Assert.True(Controller.PumpUntil(Function() c.Status().Contains("Fire drill alarm finished.")))
            Assert.Contains("* The bell timetable is paused for running an alarm drill.", c.Status())
            ' The Fire bell pattern has two loops, so the drill rings exactly twice.
            Assert.Equal(2, Rings(relay))
            Assert.Equal("Resume Bell Timetable", c.Ctl(Of Button)("btnPauseOrResumeTimetable").Text)
            Assert.True(Controller.PumpUntil(Function() c.Status().Contains("All Clear finished.")))
            ' All Clear adds one ring, making three, and the last relay command must be off so
            ' that the bell is not left ringing once the timetable resumes.
            Assert.Equal(3, Rings(relay))
            Assert.True(Controller.PumpUntil(Function() c.Status().Contains("Class bell timetable is resumed.")))
            Assert.Equal("relay off", relay.Commands().Last())
            Assert.True(c.Timer("BellSchedulingTimer").Enabled)
            ' With the day's only drill done, the drill schedule button is disabled.
            Assert.False(c.Ctl(Of Button)("btnPauseOrResumeDrillSchedule").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub AnAudioDrillPlaysItsFileForItsLoopsThenAllClearAndTheTimetableResumes()
        Using c As Controller = Controller.Started(Controller.Devices(2, 2), Controller.Alarms, Controller.Bells("P1@" & Controller.At(240) & "^5|"),
                                                   Controller.Drills(False, "1^Fire@" & Controller.At(2) & "~All Clear@" & Controller.At(7)))
            Dim strAudio As String = c.Root & "\Audio Files\"
            Assert.True(Controller.PumpUntil(Function() c.Output.ToString().Contains("playing " & strAudio & "Fire-Alarm.wav")))
            Dim dtPlayed As Date = Now
            Assert.True(Controller.PumpUntil(Function() c.Output.ToString().Contains("finished " & strAudio & "Fire-Alarm.wav")))
            Assert.InRange(Now.Subtract(dtPlayed).TotalSeconds, 1.8, 3)
            Assert.Contains("All Clear start time: ", c.Status())
            ' All Clear on the speaker plays BellRingtone.wav once the Fire alarm has ended.
            Assert.True(Controller.PumpUntil(Function() c.Output.ToString().Contains("playing " & strAudio & "BellRingtone.wav")))
            Assert.Contains("All Clear started...", c.Status())
            Assert.True(Controller.PumpUntil(Function() c.Status().Contains("Class bell timetable is resumed.")))
        End Using
    End Sub

    <Fact>
    Public Sub AnAudioDrillNamingNoAlarmIsReportedAndAllClearAndTheNextDrillFollow()
        Using c As Controller = Controller.Started(Controller.Devices(2, 2), Controller.Alarms, Controller.Bells("P1@" & Controller.At(240) & "^5|"),
                                                   Controller.Drills(False, "1^Tornado@" & Controller.At(2) & "~All Clear@" & Controller.At(5) & "|2^Fire@" & Controller.At(240) & "~All Clear@" & Controller.At(270)))
            ' Tornado has no alarm audio, so the error is reported, yet All Clear still plays. The
            ' drill timer stays on for the second drill, and the resume timer stays on for the
            ' timetable.
            Assert.True(Controller.PumpUntil(Function() c.Output.ToString().Contains("playing " & c.Root & "\Audio Files\BellRingtone.wav")))
            Assert.Contains("* Error: the alarm audio name is empty. The alarm is not operational.", c.Status())
            Assert.True(c.Timer("DrillSchedulingTimer").Enabled)
            Assert.True(c.Timer("ResumeTimetableTimer").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ABellDrillNamingNoAlarmIsReportedAndAllClearAndTheTimetableFollow()
        Using c As Controller = Controller.Started(Controller.Devices(1, 1), Controller.Alarms, Controller.Bells("P1@" & Controller.At(240) & "^5|"),
                                                   Controller.Drills(True, "1^Tornado@" & Controller.At(2) & "~All Clear@" & Controller.At(5)))
            ' On the bell, the unknown Tornado drill is reported as not set up, and the schedule
            ' timer still runs so that the following steps are reached.
            Assert.True(Controller.PumpUntil(Function() c.Status().Contains("* The alarm drill: Tornado is not set up.")))
            Assert.True(c.Timer("DrillSchedulingTimer").Enabled)
            ' Each step is awaited in turn, so All Clear must finish before the timetable resume
            ' is found.
            For Each strStep In {"All Clear finished.", "Class bell timetable is resumed."}
                Assert.True(Controller.PumpUntil(Function() c.Status().Contains(strStep)))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub PausingTheDrillScheduleCancelsTheDrillAndResumingReloadsTodaysDrills()
        Using relay As New Relay("/dev/ttyUSB83"),
              c As Controller = Controller.Started(Controller.Devices(1, 1, relay.Port), Controller.Alarms, Controller.Users,
                                                   Controller.Drills(True, "1^Fire@" & Controller.At(2) & "~All Clear@" & Controller.At(20) & "|2^Lockdown@" & Controller.At(240) & "~All Clear@" & Controller.At(270)))
            Dim btn As Button = c.Ctl(Of Button)("btnPauseOrResumeDrillSchedule")
            ' Waits for the Fire drill's first ring before pausing, so that a drill is running
            ' when the pause comes.
            Assert.True(Controller.PumpUntil(Function() Rings(relay) > 0))
            c.Answer("teacher/chalk")
            ' Pausing with a login stops the running drill as well as the drill schedule.
            btn.PerformClick()
            Assert.Contains("The drill is stopped by user.", c.Status())
            Assert.Contains("* The drill schedule is paused by teacher", c.Status())
            Assert.False(c.Timer("DrillSchedulingTimer").Enabled)
            ' Three seconds later there is still one ring and the last command is off: the drill's
            ' second loop never rang, and the bell was left off.
            Controller.Pump(3000)
            Assert.Equal(1, Rings(relay))
            Assert.Equal("relay off", relay.Commands().Last())

            ' Resuming takes no login and reloads today's drills, so the Lockdown drill at At(240)
            ' gets a start time.
            btn.PerformClick()
            Assert.Contains("Lockdown alarm drill start time: ", c.Status())
            Assert.Equal("The drill schedule is resumed.", c.LastStatus())
            Assert.True(c.Timer("DrillSchedulingTimer").Enabled)

            ' With no drills left for today.
            c.Sql("DELETE FROM AlarmDrills")
            ' With the drills table emptied, a pause and a resume find nothing to reload; the
            ' status says so, and the button is disabled.
            c.Answer("teacher/chalk")
            btn.PerformClick()
            btn.PerformClick()
            Assert.Equal("The drill schedule is resumed. No more alarm drill today.", c.LastStatus())
            Assert.False(btn.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub FireAndLockdownAskFirstThenPauseEverythingAndRunUntilCleared()
        Using relay As New Relay("/dev/ttyUSB84"),
              c As Controller = Controller.Started(Controller.Devices(1, 3, relay.Port), Controller.Alarms, Controller.Bells("P1@" & Controller.At(240) & "^5|"))
            Dim strAudio As String = c.Root & "\Audio Files\"
            ' Declining the confirmation rings nothing and leaves the timetable unpaused.
            c.Answer("No")
            c.Ctl(Of Button)("btnFire").PerformClick()
            Controller.Pump(500)
            Assert.Equal(0, Rings(relay))
            Assert.Equal("Pause Bell Timetable", c.Ctl(Of Button)("btnPauseOrResumeTimetable").Text)

            c.Answer("Yes")
            ' Once the alarm is confirmed, both the timetable and the drill schedule are paused,
            ' as the two button texts show.
            c.Ctl(Of Button)("btnFire").PerformClick()
            Assert.Contains("* Fire alarm applied by a local user.", c.Status())
            Assert.Equal("Resume Bell Timetable", c.Ctl(Of Button)("btnPauseOrResumeTimetable").Text)
            Assert.Equal("Resume Drill Schedule", c.Ctl(Of Button)("btnPauseOrResumeDrillSchedule").Text)
            ' The pattern's two loops are passed: an alarm rings until it is cleared.
            Assert.True(Controller.PumpUntil(Function() Rings(relay) >= 4))
            Assert.Contains("playing " & strAudio & "Fire-Alarm.wav", c.Output.ToString())
            Assert.DoesNotContain("finished " & strAudio & "Fire-Alarm.wav", c.Output.ToString())

            c.Answer("Yes")
            ' A second alarm replaces the first: the Fire audio is stopped, Lockdown's file plays,
            ' and the bell rings at least twice more.
            c.Ctl(Of Button)("btnLockdown").PerformClick()
            Assert.Contains("* Lockdown alarm applied by a local user.", c.Status())
            Assert.Contains("stopped " & strAudio & "Fire-Alarm.wav", c.Output.ToString())
            Assert.Contains("playing " & strAudio & "Lockdown-Alarm.wav", c.Output.ToString())
            Dim intRings As Integer = Rings(relay)
            Assert.True(Controller.PumpUntil(Function() Rings(relay) >= intRings + 2))
        End Using
    End Sub

    <Fact>
    Public Sub AnotherAlarmFromTheListRunsOnEachDeviceType()
        Using relay As New Relay("/dev/ttyUSB85"),
              c As Controller = Controller.Started(Controller.Devices(1, 1, relay.Port), Controller.Alarms)
            Dim lstNames As ListBox = c.Ctl(Of ListBox)("lstboxAlarmNames")
            Dim strAudio As String = c.Root & "\Audio Files\"
            ' The bell alarm needs only a selection and a confirmed start to begin ringing.
            lstNames.SelectedItem = "Earthquake"
            c.Answer("Yes")
            c.Ctl(Of Button)("btnStartAlarm").PerformClick()
            Assert.Contains("Earthquake was started by local user.", c.Status())
            Assert.True(Controller.PumpUntil(Function() Rings(relay) >= 2))

            ' The audio speaker, by double click.
            c.Set("intAlarmDeviceType", 2)
            c.Call("LoadAlarmDataByDeviceTypeAndSetNameList", True)
            lstNames.SelectedItem = "Evacuate"
            c.Answer("Yes")
            ' Control.OnDoubleClick is protected, so reflection raises the double click on the
            ' list directly.
            GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(lstNames, {EventArgs.Empty})
            Assert.Contains("Evacuate was started by local user.", c.Status())
            Assert.Contains("playing " & strAudio & "Fire-Alarm.wav", c.Output.ToString())
            Dim intRings As Integer = Rings(relay)
            Controller.Pump(2500)
            ' Over 2.5 seconds no new ring arrives: the speaker-only Evacuate alarm leaves the
            ' relay quiet.
            Assert.Equal(intRings, Rings(relay))

            ' Bell and speaker: the audio alarm and the bell.
            c.Set("intAlarmDeviceType", 3)
            c.Call("LoadAlarmDataByDeviceTypeAndSetNameList", True)
            lstNames.SelectedItem = "Evacuate"
            c.Answer("Yes")
            c.Ctl(Of Button)("btnStartAlarm").PerformClick()
            ' Splitting on the text gives one more piece than it has occurrences, so 3 pieces
            ' means Fire-Alarm.wav was played twice: once for the speaker run and once for this
            ' one.
            Assert.Equal(3, c.Output.ToString().Split({"playing " & strAudio & "Fire-Alarm.wav"}, StringSplitOptions.None).Length)
            Assert.True(Controller.PumpUntil(Function() Rings(relay) > intRings))
            ' Evacuate has no bell pattern: the bell rings on until the alarm is stopped.
            Dim intSeen As Integer = relay.Commands().Count
            Controller.Pump(3000)
            Assert.DoesNotContain("relay off", relay.Commands().Skip(intSeen))
            Assert.DoesNotContain("* Error: The alarm: Evacuate is not set up.", c.Status())
        End Using
    End Sub

    <Fact>
    Public Sub ClearAlarmStopsWhatRunsOffersAllClearAndTheSchedulesResume()
        Using relay As New Relay("/dev/ttyUSB86"),
              c As Controller = Controller.Started(Controller.Devices(1, 1, relay.Port), Controller.Alarms, Controller.Bells("P1@" & Controller.At(240) & "^5|"),
                                                   {"UPDATE Alarm SET Alarm_Pattern = '1+1|#5' WHERE Alarm_Name = 'All Clear'"})
            Dim btnClear As Button = c.Ctl(Of Button)("btnClearAlarm")
            ' The first two prompts are the Fire confirmation and the stop that was refused, which
            ' left the alarm running.
            c.Answer("Yes")
            c.Ctl(Of Button)("btnFire").PerformClick()
            Assert.True(Controller.PumpUntil(Function() Rings(relay) >= 1))
            c.Answer("No")
            btnClear.PerformClick()
            Assert.True(CBool(c.Get("blnAlarmIsRunning")))

            ' Two answers are given for the two prompts of this click; Skip(2) leaves only those,
            ' in order.
            c.Answer("Yes", "Yes")
            btnClear.PerformClick()
            Assert.Equal({"Are you sure you want to stop the emergency alarm?", "Do you want to run All-Clear?"}, c.Seen.Skip(2))
            Assert.Contains("Alarm is stopped by a local user.", c.Status())
            Assert.Contains("All Clear is run by a local user.", c.Status())
            Dim intRings As Integer = Rings(relay)
            Assert.True(Controller.PumpUntil(Function() Rings(relay) > intRings))

            ' All-Clear stopped in turn; no All-Clear is offered again.
            c.Answer("Yes")
            btnClear.PerformClick()
            Assert.Equal("Are you sure you want to stop All-Clear?", c.Seen.Last())
            Assert.Contains("All-Clear is stopped by a local user", c.Status())
            Assert.True(Controller.PumpUntil(Function() c.Status().Contains("The drill schedule is resumed.")))
            Assert.Contains("Class bell timetable is resumed automatically.", c.Status())
            Assert.True(c.Timer("BellSchedulingTimer").Enabled)

            ' Nothing running: All-Clear is offered.
            c.Answer("Yes")
            btnClear.PerformClick()
            Assert.Equal("Do you want to run All-Clear?", c.Seen.Last())
            Assert.True(CBool(c.Get("blnAllClearIsRunning")))
        End Using
    End Sub

    <Fact>
    Public Sub AfterAllClearOnTheSpeakerTheResumedTimetableRingsAndStopsItsBells()
        Dim strNext As String = Controller.At(240)
        Using c As Controller = Controller.Started(Controller.Devices(2, 2), Controller.Alarms, Controller.Bells("P1@" & Controller.At(10) & "^2|P2@" & strNext & "^5|"))
            c.Answer("Yes")
            c.Ctl(Of Button)("btnFire").PerformClick()
            ' One click stops the alarm and starts All-Clear; the wait is for All-Clear's ringtone
            ' to finish on the speaker.
            c.Answer("Yes", "Yes")
            c.Ctl(Of Button)("btnClearAlarm").PerformClick()
            Assert.True(Controller.PumpUntil(Function() c.Output.ToString().Contains("finished " & c.Root & "\Audio Files\BellRingtone.wav")))
            ' The drill schedule's resume comes first and resumes the timetable too.
            c.Timer("ResumeDrillScheduleTimer").Interval = 100
            ' The resumed timetable plays a bell on the speaker and stops it, and the next bell
            ' shown is then P2, set at strNext.
            Assert.True(Controller.PumpUntil(Function() c.Status().Contains("Bell rington stopped.")))
            Assert.Contains("Next bell time: " & CDate(strNext).ToLongTimeString(), c.Status())
        End Using
    End Sub
End Class
