' Rings the class bell timetable and alarm, drill and all-clear bell sequences through a serial
' relay, a media player or both. BellSchedulingTimer_Tick does most of the work: each tick rings
' the current item through RunBell, which arms BellRingDurationTimer for the ring length. The tick
' then re-arms itself, either for ring plus pause of the current alarm item or, for the normal
' timetable, with GetNextIntervalForBellSchedulingTimer. The shared flags for a paused timetable
' and for a running alarm, drill or all-clear pick the branch, and the pause and resume methods
' set and clear them. The button captions also serve as state and are read back to decide whether
' to pause or resume.
Option Strict Off
Option Explicit On

Partial Public Class fenlaLio
    Inherits System.Windows.Forms.Form

#Region " Class Bell Scheduling And Alarm Drill Scheduling "
    Private Sub BellSchedulingTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BellSchedulingTimer.Tick
        'This timer start bell to ring at specific time as bell timetable or drill alarms scheduled today (yyyy-mm-dd).
        Try
            ' The timer is stopped first so it cannot fire again while this tick is handled. It is
            ' restarted at the end only when a positive interval has been worked out.
            BellSchedulingTimer.Stop()

            'This is to resume to ring bell and to continue waiting one of the following:
            '(1) the rest of pause duration time for this bell item and an alarm drill is still running).
            '(2) the rest of pause duration or ring duration time of this bell (an alarm drill is finished).
            If blnBellTimetableIsPaused And blnAlarmIsRunning = False And blnDrillIsRunning = False And blnAllClearIsRunning = False Then
                ' The timetable is paused and no alarm, drill or all-clear is running, so the tick
                ' ends here and the scheduling timer is not restarted. Only resuming the
                ' timetable, which calls SetBellTimerForFirstBell, arms it again.
                BellRingDurationTimer.Stop()
                Exit Sub
            End If

            ' lngBellRingMilliSeconds holds the ring length of the item chosen by the previous
            ' tick. RunBell starts the bell and arms BellRingDurationTimer for that many
            ' milliseconds.
            RunBell(lngBellRingMilliSeconds)
            ' The start message is logged only while LoopNumLeft still equals PresetLoopNum, so
            ' later loops of the same drill do not repeat it.
            If blnDrillIsRunning AndAlso objAlarmBellSettings.PresetLoopNum = objAlarmBellSettings.LoopNumLeft Then
                Dim strDrillName As String = objAlarmBellSettings.Name
                If strDrillName = "All Clear" Then
                    logControllerMessageAndAddToStatusBox(strDrillName & " started...")
                Else
                    logControllerMessageAndAddToStatusBox(" The drill " & strDrillName & " alarm started...")
                End If
            End If
            Dim BellIntervalMilliSeconds As Long = 0
            ' With no ring/pause pairs, a running all-clear ends after the single ring started
            ' above. The timer is stopped and disposed without computing a next interval.
            If objAlarmBellSettings.RingPausePairNum < 1 Then
                If blnAllClearIsRunning Then
                    BellSchedulingTimer.Stop()
                    BellSchedulingTimer.Dispose()
                    Exit Sub
                End If
            End If

            If blnAlarmIsRunning Then
                ' The next tick comes after this ring plus the item's pause. For example, a 3000
                ' ms ring and a 2000 ms pause give 5000 ms: the bell sounds for 3000 ms, stays
                ' silent for 2000 ms, and then the next item rings.
                BellIntervalMilliSeconds = lngBellRingMilliSeconds + objAlarmBellSettings.CurrentBellItem.PauseDurationMilliSec

                ' If it is still in the loop, then move to next alarm bell item
                ' otherwise, reset the item index and move to the first next loop bell item.
                If objAlarmBellSettings.NextBellItem IsNot Nothing Then
                    ' The ring length for the next tick is read from CurrentBellItem once
                    ' NextBellItem has been checked. It is stored in lngBellRingMilliSeconds for
                    ' the next call to RunBell.
                    lngBellRingMilliSeconds = objAlarmBellSettings.CurrentBellItem.RingDurationMilliSec
                Else
                    ' At the end of the item list an emergency alarm always starts over at the
                    ' first item. It never checks LoopNumLeft, so it keeps ringing until something
                    ' outside this tick clears blnAlarmIsRunning.
                    objAlarmBellSettings.ResetAlarmItemIndex()
                    lngBellRingMilliSeconds = objAlarmBellSettings.NextBellItem.RingDurationMilliSec
                End If

            ElseIf blnAllClearIsRunning Or blnDrillIsRunning Then
                If objAlarmBellSettings.CurrentBellItem IsNot Nothing Then
                    ' If there is no current item, the interval stays 0. Unless the reset branch
                    ' below applies, that 0 makes the code at the end stop and dispose the timer.
                    BellIntervalMilliSeconds = lngBellRingMilliSeconds + objAlarmBellSettings.CurrentBellItem.PauseDurationMilliSec
                Else
                    BellIntervalMilliSeconds = 0
                End If
                ' If it is still in the loop, then move to next alarm bell item
                ' otherwise, reset the item index and move to the first next loop bell item.
                If objAlarmBellSettings.NextBellItem IsNot Nothing Then
                    lngBellRingMilliSeconds = objAlarmBellSettings.CurrentBellItem.RingDurationMilliSec
                Else
                    ' If loops are left after this one, start again from the first item. If none
                    ' are left, the sequence is finished and the timer is stopped.
                    If objAlarmBellSettings.LoopNumLeft > 1 Then
                        objAlarmBellSettings.ResetAlarmItemIndex()
                        lngBellRingMilliSeconds = objAlarmBellSettings.NextBellItem.RingDurationMilliSec
                    Else
                        ' This is the last item of the last loop. The ring length and interval are
                        ' zeroed and the timer is disposed, so nothing more is scheduled from this
                        ' sequence.
                        blnAllClearIsRunning = False
                        lngBellRingMilliSeconds = 0
                        BellIntervalMilliSeconds = 0
                        BellSchedulingTimer.Stop()
                        BellSchedulingTimer.Dispose()
                        Dim strName As String = objAlarmBellSettings.Name
                        Dim strFinishedMessage As String = ""
                        ' The names are compared without regard to case. The no-signal all-clear
                        ' is reported as the end of the drill, and any other name as its own
                        ' drill.
                        If strName.ToLower = "All Clear".ToLower Then
                            strFinishedMessage = "All Clear finished."
                        ElseIf strName.ToLower = "All Clear (no signal)".ToLower Then
                            strFinishedMessage = "The alarm drill finished."
                        Else
                            strFinishedMessage = strName & " drill alarm finished."
                        End If

                        logControllerMessageAndAddToStatusBox(strFinishedMessage)
                        ' Log and print the next drill time in the status text box.
                        If objDayDrillSettings.CurrentIndex >= 0 AndAlso blnDrillIsRunning Then
                            Dim strDrillName As String = objDayDrillSettings.CurrentDrill.Name
                            ' The two all-clear names get their own wording. Only those entries
                            ' add a separator line and trim the status list.
                            If strDrillName <> "All Clear" And strDrillName <> "All Clear (no signal)" Then
                                lstboxStatus.Items.Add("Next drill " & strDrillName & " alarm start time: " & objDayDrillSettings.CurrentDrill.Time)
                            Else
                                If strDrillName = "All Clear" Then
                                    lstboxStatus.Items.Add(strDrillName & " start time: " & objDayDrillSettings.CurrentDrill.Time)
                                Else
                                    lstboxStatus.Items.Add("The drill end time: " & objDayDrillSettings.CurrentDrill.Time)
                                End If
                                lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
                                CheckAndReduceStatusListboxSize()
                            End If
                        End If
                        ' When the all-clear or no-signal item finishes, resume the class bell timetable after a set interval.
                        If strName.ToLower = "All Clear".ToLower Then
                            ' After an all-clear that is part of a drill, only the bell timetable
                            ' is resumed. Otherwise the drill schedule is resumed as well, with
                            ' the longer interval.
                            If blnDrillIsRunning Then
                                AutoResumeBellTimetableInGivenInterval(10000)
                            Else
                                AutoResumeDrillScheduleAndBellTimetableInGivenInterval(20000)
                            End If
                            ' All three running flags are cleared and the tick exits before the
                            ' interval check below. The timer has already been disposed above.
                            blnAllClearIsRunning = False
                            blnAlarmIsRunning = False
                            blnDrillIsRunning = False
                            Exit Sub
                        ElseIf strName.ToLower = "All Clear (no signal)".ToLower Then
                            If blnDrillIsRunning Then
                                ' The no-signal all-clear resumes on the same paths as the
                                ' all-clear but passes 2 instead of 10000 or 20000.
                                AutoResumeBellTimetableInGivenInterval(2)
                            Else
                                AutoResumeDrillScheduleAndBellTimetableInGivenInterval(2)
                            End If
                            blnAllClearIsRunning = False
                            blnAlarmIsRunning = False
                            blnDrillIsRunning = False
                            Exit Sub
                        End If
                    End If
                End If
            Else
                ' Normal timetable: the helper supplies the wait until the next scheduled bell. A
                ' value of 0 or less stops and disposes the timer.
                BellIntervalMilliSeconds = GetNextIntervalForBellSchedulingTimer()
            End If
            If BellIntervalMilliSeconds > 0 Then
                ' Interval is in milliseconds. The interval is a Long assigned to an Integer
                ' property, which Option Strict Off allows.
                BellSchedulingTimer.Interval = BellIntervalMilliSeconds
                BellSchedulingTimer.Start()
            Else
                BellSchedulingTimer.Stop()
                BellSchedulingTimer.Dispose()
            End If

        Catch exp As Exception
            ' Any failure is only logged. Because the timer was stopped at the start of the tick,
            ' it stays stopped after an exception.
            logControllerMessageAndAddToStatusBox(" BellSchedulingTimer_Tick() Exception: " & exp.Message)
        End Try
    End Sub


    Private Sub btnHide_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHide.Click
        Try
            ' The form is hidden rather than closed, and the tray icon is made visible so the
            ' controller stays reachable from the notification area.
            Me.Hide()
            iBellControllerIcon.Visible = True
        Catch exp As Exception
            objLog.TraceLog(" btnHide_Click() Exception: " & exp.Message, "Controller Plus Log")
        End Try
    End Sub

    Private Sub btnRingOrStopBell_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRingOrStopBell.Click
        Dim strMessage As String = ""
        Try
            ' The button caption doubles as the manual ring state: "Ring Bell" means silent, "Stop
            ' Bell" means ringing.
            If btnRingOrStopBell.Text = "Ring Bell" Then
                ' Device type 1 uses only the relay, 2 only the media player ringtone, and 3 both.
                Select Case intBellDeviceType
                    Case 1
                        TurnOnBellDevice()
                    Case 2
                        ' If the ringtone fails to start on a sound-only device, the handler
                        ' returns before the caption changes, so the button still reads "Ring
                        ' Bell" and nothing is logged here.
                        If Not PlayBellRington() Then
                            Exit Sub
                        End If
                    Case 3
                        TurnOnBellDevice()
                        ' For type 3 the ringtone result is ignored, because the relay has already
                        ' been switched on.
                        PlayBellRington()
                    Case Else
                        logControllerMessageAndAddToStatusBox("Unknown bell device type " & intBellDeviceType & vbNewLine & _
                        "Please ask your system administrator to check the database.")
                End Select
                btnRingOrStopBell.Text = "Stop Bell"
                strMessage = "User rang bell manually."
            ElseIf btnRingOrStopBell.Text = "Stop Bell" Then
                Select Case intBellDeviceType
                    Case 1
                        TurnOffBellDevice()
                    Case 2
                        ' Stopping the media player and closing it ends the ringtone for the
                        ' sound-only device.
                        AxWindowsMediaPlayer.Ctlcontrols.stop()
                        AxWindowsMediaPlayer.close()
                    Case 3
                        TurnOffBellDevice()
                        AxWindowsMediaPlayer.Ctlcontrols.stop()
                        AxWindowsMediaPlayer.close()
                    Case Else
                        logControllerMessageAndAddToStatusBox("Unknown bell device type " & intBellDeviceType & vbNewLine & _
                        "Please ask your system administrator to check the database.")
                End Select
                btnRingOrStopBell.Text = "Ring Bell"
                strMessage = "User stopped bell manually."
                ' The button is re-enabled only if CheckRelayConnection reports the relay as
                ' reachable.
                If CheckRelayConnection() Then
                    btnRingOrStopBell.Enabled = True
                End If
            End If
            logControllerMessageAndAddToStatusBox(strMessage)
            CheckAndReduceStatusListboxSize()
        Catch exp As Exception
            logControllerMessageAndAddToStatusBox("btnRingOrStopBell_Click() Exception: " & exp.Message)
        End Try
    End Sub

    Private Sub btnStopBell_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' This handler only switches the relay off. It does not stop the media player or
            ' change the Ring/Stop caption.
            TurnOffBellDevice()
            logControllerMessageAndAddToStatusBox("Manually stopped ringing by user.")
            If CheckRelayConnection() Then
                btnRingOrStopBell.Enabled = True
            End If
            CheckAndReduceStatusListboxSize()
        Catch exp As Exception
            logControllerMessageAndAddToStatusBox("btnStopBell_Click() Exception: " & exp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A positive duration starts the bell and arms BellRingDurationTimer for that many
    ''' milliseconds. A duration of 0 silences the bell according to the device type.
    ''' </summary>
    Private Sub RunBell(ByVal lngBellRingDuration As Long)
        ' lngBellRingDuration is longer than 0, this means some kind of bell should be ringing (or play a sound)
        ' lngBellRingDuration is 0, turn off bell. no ring.
        Try
            ' The ring timer is stopped first, so a timer left over from an earlier ring cannot
            ' end this new ring early.
            BellRingDurationTimer.Stop()
            If lngBellRingDuration > 0 Then
                ' While the timetable is running, the device type decides between relay, ringtone
                ' or both. Only the ringtone cases log a start message here, because
                ' TurnOnBellDevice reports relay starts itself.
                If Not blnBellTimetableIsPaused Then
                    If intBellDeviceType = 3 Then
                        TurnOnBellDevice()
                        PlayBellRington()
                        logControllerMessageAndAddToStatusBox("Bell rington started.")
                    ElseIf intBellDeviceType = 2 Then
                        PlayBellRington()
                        logControllerMessageAndAddToStatusBox("Bell rington started.")
                    Else
                        TurnOnBellDevice()
                    End If
                Else
                    ' The bell timetable is paused, but an alarm or drill is ringing.
                    TurnOnBellDevice()
                End If
                BellRingDurationTimer.Interval = lngBellRingDuration
                BellRingDurationTimer.Start()
            Else
                ' Device types 2 and 3 stop and close the media player, and type 3 also switches
                ' the relay off. Type 1 switches only the relay off.
                If intBellDeviceType <> 1 Then
                    AxWindowsMediaPlayer.Ctlcontrols.stop()
                    AxWindowsMediaPlayer.close()
                    If intBellDeviceType = 3 Then TurnOffBellDevice()
                Else
                    TurnOffBellDevice()
                End If
            End If
        Catch exp As Exception
            logControllerMessageAndAddToStatusBox("RunBell() Exception: " & exp.Message)
        End Try
    End Sub

    Private Sub TurnOnBellDevice()
        ' Turn On bell is the same for ring bell, siren or horn.
        Dim arrBellOnCmd() As Byte = {255, 1, 1}
        ' Whether or not the port was already open, the three-byte on command is written and the
        ' port is then closed, so each later call normally takes the Open path.
        If Not spRelaySerialPort.IsOpen Then
            Try
                spRelaySerialPort.Open()
                spRelaySerialPort.Write(arrBellOnCmd, 0, 3)
                spRelaySerialPort.Close()
                ' PlayRingToneTimer is started with a 10 ms interval right after the relay is
                ' switched on.
                PlayRingToneTimer.Interval = 10
                PlayRingToneTimer.Start()
                ' "Bell started." is added only for timetable rings, so alarm and drill sequences
                ' do not fill the status list with a line for every ring.
                If Not (blnAlarmIsRunning Or blnDrillIsRunning) Then
                    lstboxStatus.Items.Add("Bell started.")
                End If
            Catch ex As Exception
                ' Any exception from opening or writing the port is reported as a disconnected USB
                ' relay.
                logControllerMessageAndAddToStatusBox("* Starting Bell Error: USB Relay is not connected.")
            End Try
        Else
            Try
                spRelaySerialPort.Write(arrBellOnCmd, 0, 3)
                spRelaySerialPort.Close()
                PlayRingToneTimer.Interval = 10
                PlayRingToneTimer.Start()
                If Not (blnAlarmIsRunning Or blnDrillIsRunning) Then
                    lstboxStatus.Items.Add("Bell started.")
                End If
            Catch ioe As Exception
                logControllerMessageAndAddToStatusBox("* Starting Bell Error: USB Relay is not connected.")
            End Try
        End If
        CheckAndReduceStatusListboxSize()
    End Sub

    Private Sub TurnOffBellDevice()
        ' Turn off bell is the same for ring bell, siren or horn.
        Dim arrBellOffCmd() As Byte = {255, 1, 0}
        ' The off command goes through the same open, write and close sequence as
        ' TurnOnBellDevice.
        If Not spRelaySerialPort.IsOpen Then
            Try
                spRelaySerialPort.Open()
                spRelaySerialPort.Write(arrBellOffCmd, 0, 3)
                spRelaySerialPort.Close()
            Catch ex As Exception
                ' On a sound-only device (type 2) a relay error is ignored and the method goes on
                ' to the "Bell stopped." lines. For other types the error is logged and the method
                ' returns early.
                If intBellDeviceType <> 2 Then
                    logControllerMessageAndAddToStatusBox("* Stop Bell error: USB Relay is not connected.")
                    Exit Sub
                End If
            End Try
        Else
            Try
                spRelaySerialPort.Write(arrBellOffCmd, 0, 3)
                spRelaySerialPort.Close()
            Catch ioe As Exception
                If intBellDeviceType <> 2 Then
                    logControllerMessageAndAddToStatusBox("* Stop Bell error: USB Relay is not connected.")
                    Exit Sub
                End If
            End Try
        End If
        ' As with starting, the stop lines and separator are written only when no alarm or drill
        ' is running.
        If Not (blnAlarmIsRunning Or blnDrillIsRunning) Then
            lstboxStatus.Items.Add("Bell stopped.")
            lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
        End If
        CheckAndReduceStatusListboxSize()
    End Sub

    Protected Sub PauseBellTimetableAutomatically()
        ' This is used by starting and ending alarm drill, or pausing bell by normal user.
        Try
            ' Nothing is done while the controller is closing, so shutdown does not touch controls
            ' or the relay.
            If blnControllerIsClosing Then
                Exit Sub
            End If
            ' A call from a non-UI thread is marshalled onto the form's thread before any control
            ' or timer is touched.
            If lstboxStatus.InvokeRequired Then
                Dim MyDelegate As New PauseBellTimetableAutomaticallyCallback(AddressOf PauseBellTimetableAutomatically)
                Me.Invoke(MyDelegate, New Object() {strMessage})
            Else
                ' The caption is the pause state, so a second call while already paused changes
                ' nothing.
                If btnPauseOrResumeTimetable.Text = "Pause Bell Timetable" Then
                    Dim strTypeMSG As String = "* The bell timetable is paused for an alarm drill."
                    If blnAlarmIsRunning Then
                        ' The balloon and log text name an emergency alarm when one is running and
                        ' an alarm drill otherwise.
                        strTypeMSG = "* The bell timetable is paused for an energency alarm."
                    End If
                    ' The relay is switched off and both timers stopped before the flag is set, so
                    ' no timetable ring or pending ring end is left active.
                    TurnOffBellDevice()
                    BellRingDurationTimer.Stop()
                    BellSchedulingTimer.Stop()
                    blnBellTimetableIsPaused = True
                    btnPauseOrResumeTimetable.Text = "Resume Bell Timetable"
                    iBellControllerIcon.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Warning
                    iBellControllerIcon.BalloonTipTitle = "iBell Notification:"
                    iBellControllerIcon.BalloonTipText = strTypeMSG
                    iBellControllerIcon.ShowBalloonTip(20000)

                    ' The yellow light is shown only when the relay is connected.
                    If blnRelayIsConnected Then ChangeTrafficLightImage("Yellow_Light_vtl.bmp")
                    logControllerMessageAndAddToStatusBox(strTypeMSG)
                End If
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* PauseBellTimetableAutomatically() Exception: " & ex.Message)
        End Try
    End Sub

    Protected Sub ResumeBellTimetableAutomatically()
        ' This is used to automatically resume bell timetable after an emergency alarm or a drill alarm.
        Try
            If blnControllerIsClosing Then
                Exit Sub
            End If
            If lstboxStatus.InvokeRequired Then
                Dim MyDelegate As New ResumeBellTimetableAutomaticallyCallback(AddressOf ResumeBellTimetableAutomatically)
                Me.Invoke(MyDelegate, New Object() {strMessage})
            Else
                ' The method only acts when the timetable is actually paused, so calling it again
                ' does nothing.
                If btnPauseOrResumeTimetable.Text = "Resume Bell Timetable" Then
                    ' The flag is cleared before the timer is re-armed, because
                    ' BellSchedulingTimer_Tick exits early while it is set and no alarm, drill or
                    ' all-clear is running.
                    blnBellTimetableIsPaused = False
                    ' Set bell for first one today as class bell timetable is resumed.
                    SetBellTimerForFirstBell(Today)
                    btnPauseOrResumeTimetable.Text = "Pause Bell Timetable"
                    ' The green light needs both the relay and the database to be reachable.
                    If blnRelayIsConnected And blnDatabaseIsAccessible Then ChangeTrafficLightImage("Green_Light_vtl.bmp")
                    Dim strTypeMsg As String = "Class bell timetable is resumed automatically."
                    iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Info
                    iBellControllerIcon.BalloonTipTitle = "iBell Infomation"
                    iBellControllerIcon.BalloonTipText = strTypeMsg
                    iBellControllerIcon.ShowBalloonTip(4000)
                    logControllerMessageAndAddToStatusBox(strTypeMsg)
                    ' Stopping and then starting CheckUpdateTimer restarts its countdown from the
                    ' moment of resuming.
                    CheckUpdateTimer.Stop()
                    CheckUpdateTimer.Start()
                    ' The running flags are cleared after the timetable has been re-armed, so the
                    ' next scheduling tick takes the normal timetable branch.
                    blnAlarmIsRunning = False
                    blnDrillIsRunning = False
                    blnAllClearIsRunning = False
                    ' Check if there is a pending request to update the class bell timetable or to resume the class bell time table.
                    CheckAndProcessDelayedUpdateRequest()
                End If
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* ResumeBellTimetableAutomatically() Exception: " & ex.Message)
        End Try
    End Sub

    Protected Sub PauseOrResumeBellTimetableByDrill()
        ' This is used to pause or resume bell timetable when starting and finishing process drill alarms.
        ' Pausing bell timetable changes state from "Pause Bell Timetable" to "Resume Bell Timetable";
        ' Resuming bell timetable changes state from "Resume Bell Timetable" to "Pause Bell Timetable"
        Dim strTypeMSG As String = ""
        Try
            If blnControllerIsClosing Then
                Exit Sub
            End If
            If lstboxStatus.InvokeRequired Then
                Dim MyDelegate As New PauseOrResumeBellTimetableByDrillCallback(AddressOf PauseOrResumeBellTimetableByDrill)
                Me.Invoke(MyDelegate, New Object() {strTypeMSG})
            Else
                ' The caption picks the direction: a running timetable is paused, and a paused one
                ' is resumed.
                If btnPauseOrResumeTimetable.Text = "Pause Bell Timetable" Then
                    PauseBellTimetableAutomatically()
                ElseIf btnPauseOrResumeTimetable.Text = "Resume Bell Timetable" Then
                    ' A running emergency alarm blocks resuming. A running drill does not, because
                    ' this path is the one used when a drill finishes.
                    If blnAlarmIsRunning Then
                        logControllerMessageAndAddToStatusBox("* An alarm is running. The class bell timetable cannot be resumed until the emergency alarm is finished or cleared.")
                        Exit Sub
                    End If
                    ResumeBellTimetableAutomatically()
                End If
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* PauseOrResumeBellTimetableByDrill() Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This is used for an emergency alarm: it pauses the bell timetable and the drill schedule and
    ''' stops any drill that is still sounding.
    ''' </summary>
    Protected Sub PauseBellTimetableAndDrillScheduleAutomatically()
        If blnControllerIsClosing Then
            Exit Sub
        End If
        Try
            If lstboxStatus.InvokeRequired Then
                Dim MyDelegate As New PauseBellTimetableAndDrillScheduleAutomaticallyCallback(AddressOf PauseBellTimetableAndDrillScheduleAutomatically)
                Me.Invoke(MyDelegate, New Object() {strMessage})
            Else
                ' The timetable is paused only if it is not paused already. The drill schedule is
                ' handled separately by its own caption.
                If btnPauseOrResumeTimetable.Text = "Pause Bell Timetable" Then
                    PauseBellTimetableAutomatically()
                End If
                If btnPauseOrResumeDrillSchedule.Text = "Pause Drill Schedule" Then
                    Dim strTypeMSG As String = "* The drill schedule is paused for an emergency alarm."
                    ' DrillSchedulingTimer is stopped so no scheduled drill can start during the
                    ' emergency.
                    DrillSchedulingTimer.Stop()
                    blnDrillScheduleIsPaused = True
                    btnPauseOrResumeDrillSchedule.Text = "Resume Drill Schedule"
                    If blnDrillIsRunning Then
                        ' Stop the drill alarm if it is still running
                        If StopAlarm() Then
                            blnDrillIsRunning = False
                            logControllerMessageAndAddToStatusBox("The drill is stopped for an emergency alarm.")
                        End If
                    End If
                    iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Warning
                    iBellControllerIcon.BalloonTipTitle = "iBell Notification:"
                    iBellControllerIcon.BalloonTipText = strTypeMSG
                    iBellControllerIcon.ShowBalloonTip(20000)
                    logControllerMessageAndAddToStatusBox(strTypeMSG)
                End If
                ' The all-clear flag is cleared in every UI-thread call, including when both were
                ' already paused.
                blnAllClearIsRunning = False    ' When an emergency alarm is run, all other alarms stopped.
            End If
        Catch exp As Exception
            logControllerMessageAndAddToStatusBox("PauseBellTimetableAndDrillScheduleAutomatically() Exception: " & exp.Message)
        End Try
    End Sub

    Protected Sub ResumeBellTimetableAndDrillScheduleAutomatically()
        If blnControllerIsClosing Then
            Exit Sub
        End If
        Try
            If lstboxStatus.InvokeRequired Then
                Dim MyDelegate As New ResumeBellTimetableAndDrillScheduleAutomaticallyCallback(AddressOf ResumeBellTimetableAndDrillScheduleAutomatically)
                Me.Invoke(MyDelegate, New Object() {strMessage})
            Else
                ' Each part is resumed only if its caption shows it is paused, so either one can
                ' already be running.
                If btnPauseOrResumeTimetable.Text = "Resume Bell Timetable" Then
                    ResumeBellTimetableAutomatically()
                End If
                If btnPauseOrResumeDrillSchedule.Text = "Resume Drill Schedule" Then
                    ' Resume paused drill schedule
                    ResumeDrillScheduleTimer.Stop()
                    Dim strTypeMsg As String = ""
                    ' Today's drill schedule is reloaded and its timer set. A False result only
                    ' logs that no drills remain, and the schedule is still marked as resumed.
                    If Not LoadDayDrillScheduleAndSetupTimer(Today, True) Then
                        logControllerMessageAndAddToStatusBox("No more alarm drills today.")
                    End If
                    btnPauseOrResumeDrillSchedule.Text = "Pause Drill Schedule"
                    btnPauseOrResumeDrillSchedule.Enabled = True

                    strTypeMsg = "The drill schedule is resumed."
                    logControllerMessageAndAddToStatusBox(strTypeMsg)
                    iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Info
                    iBellControllerIcon.BalloonTipTitle = "iBell Infomation"
                    iBellControllerIcon.BalloonTipText = strTypeMsg
                    iBellControllerIcon.ShowBalloonTip(4000)
                    btnPauseOrResumeDrillSchedule.Text = "Pause Drill Schedule"
                    ' The paused flag and the alarm and drill flags are cleared together, after
                    ' the schedule has been reloaded.
                    blnDrillScheduleIsPaused = False
                    ' A paused drill schedule is resumed. Set alarm and drill flag to FALSE.
                    blnAlarmIsRunning = False
                    blnDrillIsRunning = False
                    ' Check if there is a pending request to update the class bell timetable or to resume the class bell time table.
                    CheckAndProcessDelayedUpdateRequest()
                End If
                ' The status list is trimmed on every UI-thread call, even when nothing was
                ' resumed.
                CheckAndReduceStatusListboxSize()
            End If

        Catch exp As Exception
            logControllerMessageAndAddToStatusBox("ResumeBellTimetableAndDrillScheduleAutomatically() Exception: " & exp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Pausing by hand needs a login only when no alarm, drill or all-clear is running. During one,
    ''' it pauses at once with the reason appended. A bell ringing at that moment is ended here.
    ''' </summary>
    Private Sub btnPauseOrResumeTimetable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPauseOrResumeTimetable.Click
        Dim strTypeMSG As String = ""
        Try
            If btnPauseOrResumeTimetable.Text = "Pause Bell Timetable" Then
                strTypeMSG = "* The bell timetable is paused"
                ' Only a pause with nothing running asks for a login. The dialog must return OK,
                ' and the user name is then added to the message.
                If Not (blnAlarmIsRunning Or blnDrillIsRunning Or blnAllClearIsRunning) Then
                    objLogin = New fclsLoginControllerPlus(True, False)
                    Select Case objLogin.ShowDialog()
                        Case DialogResult.OK
                            strTypeMSG = strTypeMSG & " by " & objLogin.Username
                        Case Else
                            logControllerMessageAndAddToStatusBox("Login to pause the bell timetable is cancelled or failed.")
                            Exit Sub
                    End Select
                ElseIf blnAlarmIsRunning Then
                    strTypeMSG = strTypeMSG & " for running an emergency alarm."
                ElseIf blnDrillIsRunning Then
                    strTypeMSG = strTypeMSG & " for running an alarm drill."
                End If
                ' The ring is ended by calling the ring-duration tick handler directly, instead of
                ' waiting for BellRingDurationTimer to fire.
                If BellRingDurationTimer.Enabled Then BellRingDurationTimer_Tick(Nothing, Nothing)
                ' The scheduling timer is stopped and the paused flag set, so no further timetable
                ' bells ring until the user resumes.
                BellSchedulingTimer.Stop()
                blnBellTimetableIsPaused = True
                btnPauseOrResumeTimetable.Text = "Resume Bell Timetable"
                iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Warning
                iBellControllerIcon.BalloonTipTitle = "iBell Notification:"
                iBellControllerIcon.BalloonTipText = strTypeMSG
                iBellControllerIcon.ShowBalloonTip(20000)
                If blnRelayIsConnected Then ChangeTrafficLightImage("Yellow_Light_vtl.bmp")
                logControllerMessageAndAddToStatusBox(strTypeMSG)
            ElseIf btnPauseOrResumeTimetable.Text = "Resume Bell Timetable" Then
                ' Resuming by hand is refused while an alarm or drill is running. A running
                ' all-clear does not block it.
                If blnAlarmIsRunning Or blnDrillIsRunning Then
                    If blnAlarmIsRunning Then
                        logControllerMessageAndAddToStatusBox("* An alarm is running. The class bell timetable cannot be resumed until the alarm is finished or cleared.")
                    Else
                        logControllerMessageAndAddToStatusBox("* An alarm drill is running. The class bell timetable cannot be resumed until the drill is finished or cancelled.")
                    End If
                    Exit Sub
                End If

                ' Clearing the flag before re-arming follows the same order as
                ' ResumeBellTimetableAutomatically.
                blnBellTimetableIsPaused = False
                ' Set bell for first one today as class bell timetable will be resumed!
                SetBellTimerForFirstBell(Today)
                btnPauseOrResumeTimetable.Text = "Pause Bell Timetable"
                strTypeMSG = "Class bell timetable is resumed."
                logControllerMessageAndAddToStatusBox(strTypeMSG)
                ' If relay is connected, change traffic light image color to indicate "resume".
                If blnRelayIsConnected And blnDatabaseIsAccessible Then ChangeTrafficLightImage("Green_Light_vtl.bmp")
                iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Info
                iBellControllerIcon.BalloonTipTitle = "iBell Infomation"
                iBellControllerIcon.BalloonTipText = strTypeMSG
                iBellControllerIcon.ShowBalloonTip(4000)
                ' Restart the update check timer.
                CheckUpdateTimer.Stop()
                CheckUpdateTimer.Start()
                ' Check if there is a pending request to update the class bell timetable or to resume the class bell time table.
                CheckAndProcessDelayedUpdateRequest()
            End If
        Catch exp As Exception
            logControllerMessageAndAddToStatusBox("* btnPauseOrResumeTimetable_Click() Exception: " & exp.Message)
        End Try
    End Sub

#End Region    ' Class Bell Scheduling And Alarm Drill Scheduling Functions
End Class
