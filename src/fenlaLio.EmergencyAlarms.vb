Imports System
Imports System.Threading
Imports iBell_Plus_Lib.clsConstants
Imports iBell_Plus_Lib.clsTelnet
Imports iBell_Plus_Lib.clsUtilities

Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Data.SqlClient
Partial Public Class fenlaLio
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs the named alarm on bell, audio or both, as set by intAlarmDeviceType. The list-box
    ''' names are mapped only while blnAlarmIsRunning is set, so callers must set that flag
    ''' first. "All Clear" is sent with the flag cleared and passes through unchanged. A device
    ''' type other than 1, 2 or 3 starts nothing and still returns True.
    ''' </summary>
    Private Function StartEmergencyAlarmOrAllClear(ByVal strName As String) As Boolean
        'Start an emergency alarm or All Clear by bell/audio/both
        StartEmergencyAlarmOrAllClear = False


        Try
            'could be fire, lockdown or all-clear
            'verify if we can run any of them

            If blnAlarmIsRunning Then

                ' An empty name is rejected only for emergency alarms. With the flag cleared
                ' the name goes straight to the runners.
                If String.IsNullOrEmpty(strName) Then
                    'names of alarm are not set up
                    objLog.ModelessDisplayAndLog("Please selected an alarm name from the list box.", "Controller Plus Log")
                    Return False
                Else
                    ' The bell and audio runners take the short names, so "Fire Alarm" becomes
                    ' "Fire" and "Lockdown Alarm" becomes "Lockdown". Any other name is passed
                    ' on as given.
                    Select Case strName
                        Case "Fire Alarm"
                            strName = "Fire"
                        Case "Lockdown Alarm"
                            strName = "Lockdown"
                    End Select
                End If
            End If

            Dim intFailedDevices As Integer = 0
            Select Case intAlarmDeviceType

                Case 1 'bell
                    If RunBellAlarm(strName) = False Then
                        objLog.ModelessDisplayAndLog("* Error: the alarm " & strName & " is not running.", "Controller Plus Log")
                        objLog.ModelessDisplayAndLog("* Error: the alarm " & strName & " is not running.", "Alarm Log")
                        Return False
                    End If

                Case 2 'audio
                    If RunAudioAlarm(strName) = False Then Return False

                ' In "both" mode one working output is enough. intFailedDevices reaches 2, and
                ' the call fails, only when bell and audio both fail.
                Case 3 'both
                    If RunBellAlarm(strName) = False Then intFailedDevices += 1
                    If RunAudioAlarm(strName) = False Then intFailedDevices += 1
                    If intFailedDevices > 1 Then Return False
            End Select

            StartEmergencyAlarmOrAllClear = True
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* StartEmergencyAlarmOrAllClear() Exception: " & ex.Message)
            objLog.TraceLog("* StartEmergencyAlarmOrAllClear() Exception: " & ex.Message, "Alarm Log")
            Return StartEmergencyAlarmOrAllClear

        End Try

    End Function

    ''' <summary>
    ''' Starts All Clear through its own bell pattern and audio settings. Timetable and drill
    ''' schedule are paused first, so nothing scheduled rings over it.
    ''' </summary>
    Private Function StartAllClear(ByVal strName As String) As Boolean
        'start all clear
        StartAllClear = False

        Try
            'pause drill and timetable automatically
            PauseBellTimetableAndDrillScheduleAutomatically()

            Dim objNamePattern As BellAlarmNamePattern


            Select Case intAlarmDeviceType
                Case 1 'bell
                    objNamePattern = GetBellAlarmNamePatternByName(strName)
                    If Not objNamePattern Is Nothing Then
                        objAlarmBellSettings = New AlarmBellSettings(objNamePattern.Name, objNamePattern.Pattern)
                    Else
                        'names of all clear are not set up
                        logControllerMessageAndAddToStatusBox("* Error: The alarm: " & strName & " is not set up.")
                        Return False
                    End If

                    ' A pattern with no ring/pause pairs counts as not set up.
                    If objAlarmBellSettings.RingPausePairNum > 0 Then
                        ' NextBellItem moves the pattern to its first item. CurrentBellItem
                        ' then supplies that item's ring length for the timer handler.
                        Dim objBellSchedule As AlarmBellRingAndPauseDuration = objAlarmBellSettings.NextBellItem


                        If Not objBellSchedule Is Nothing Then
                            'assign incoming drill duration for ring prcoessing
                            lngBellRingMilliSeconds = objAlarmBellSettings.CurrentBellItem.RingDurationMilliSec
                            'reset timer interval
                            BellSchedulingTimer.Stop()
                            ' An interval of 2 ms makes the first tick fire almost at once.
                            ' Later intervals are set from the pattern as it runs.
                            BellSchedulingTimer.Interval = 2
                            BellSchedulingTimer.Start()
                        Else
                            logControllerMessageAndAddToStatusBox("* Error: The alarm: " & strName & " is not set up.")
                            Return False
                        End If
                    Else
                        logControllerMessageAndAddToStatusBox("* Error: The alarm: " & strName & " is not set up.")
                        Return False
                    End If

                    StartAllClear = True
                Case 2 'audio

                    objAlarmAudioSettings = GetAudioAlarm_AllClearSettingsByName(strName)

                    If StartAudioAlarm(objAlarmAudioSettings) Then
                        StartAllClear = True
                    End If

                    'resume drill and timetable automatically in 10000 milliseconds if timetable is paused automatically before
                    AutoResumeDrillScheduleAndBellTimetableInGivenInterval(10000)

                ' In this mode only the audio result sets the return value. A missing or empty
                ' bell pattern still returns False after the audio has already started.
                Case 3 'both
                    'audio
                    objAlarmAudioSettings = GetAudioAlarm_AllClearSettingsByName(strName)

                    If StartAudioAlarm(objAlarmAudioSettings) Then
                        StartAllClear = True
                    End If

                    'resume drill and timetable automatically in 10000 milliseconds if timetable is paused automatically before
                    AutoResumeDrillScheduleAndBellTimetableInGivenInterval(10000)

                    'bell
                    objNamePattern = GetBellAlarmNamePatternByName(strName)

                    ' With no bell pattern set up for the name, a default AlarmBellSettings
                    ' rings for a fixed 10000 ms instead of failing.
                    If objNamePattern Is Nothing Then
                        'names of all clear are not set up
                        objAlarmBellSettings = New AlarmBellSettings
                        lngBellRingMilliSeconds = 10000
                        BellSchedulingTimer.Interval = 2 'enable first interval immediately and continue with next interval
                        BellSchedulingTimer.Start()

                        'if drill is running, clear it first
                        If blnDrillIsRunning Then
                            blnDrillIsRunning = False 'for alarm log
                        End If

                    Else
                        objAlarmBellSettings = New AlarmBellSettings(objNamePattern.Name, objNamePattern.Pattern)
                        If objAlarmBellSettings.RingPausePairNum > 0 Then
                            Dim objBellSchedule As AlarmBellRingAndPauseDuration = objAlarmBellSettings.NextBellItem


                            If Not objBellSchedule Is Nothing Then
                                'assign incoming drill duration for ring prcoessing
                                lngBellRingMilliSeconds = objAlarmBellSettings.CurrentBellItem.RingDurationMilliSec
                                'reset timer interval
                                BellSchedulingTimer.Interval = 2
                                BellSchedulingTimer.Start()

                                If blnDrillIsRunning Then
                                    blnDrillIsRunning = False 'for alarm log
                                End If
                            Else
                                logControllerMessageAndAddToStatusBox("* Error: The alarm: " & strName & " is not set up.")
                                Return False
                            End If
                        Else
                            logControllerMessageAndAddToStatusBox("* Error: The alarm: " & strName & " is not set up.")
                            Return False
                        End If
                    End If

                    If blnDrillIsRunning Then
                        blnDrillIsRunning = False 'for alarm log
                    End If

                Case Else
                    logControllerMessageAndAddToStatusBox("* Error: Unknown alarm device type: " & intAlarmDeviceType & ". Please check Alarm table in database.")
            End Select

            ' Reached on every path that did not return early, including the unknown device
            ' type. The three flags then say only All Clear is running.
            blnAlarmIsRunning = False
            blnDrillIsRunning = False
            blnAllClearIsRunning = True

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* StartAllClear() Exception: " & ex.Message)
            objLog.TraceLog("* StartAllClear() Exception: " & ex.Message, "Alarm Log")
            blnAllClearIsRunning = False
            ' Returns True if the audio had already started before the exception.
            Return StartAllClear

        End Try

    End Function

    ''' <summary>
    ''' Offers All Clear to the local user, and only when it is set up. If it is not set up, it
    ''' returns False without prompting. True means the prompt was answered, not that All Clear
    ''' started.
    ''' </summary>
    Private Function PromptAndRunAllClear() As Boolean
        'run all clear
        PromptAndRunAllClear = False

        Try
            'verify if all clear is setup

            'prompt user to see if he want to run all clear
            If blnAllClearIsSetup Then
                If MessageBox.Show("Do you want to run All-Clear?", "Confirm Running All-Clear", MessageBoxButtons.YesNo) = DialogResult.Yes Then


                    PromptAndRunAllClear = True

                    'running all clear
                    blnAllClearIsRunning = True

                    PauseBellTimetableAndDrillScheduleAutomatically()

                    Dim strMessage As String = ""
                    If StartAllClear("All Clear") Then
                        strMessage = "All Clear is run by a local user."

                    Else
                        strMessage = "* Warming: Running All Clear failed."
                        If blnIsMobileAlarmUser Then
                            objLog.TraceLog("PromptAndRunAllClear() Error:" & strMessage, "Alarm Log")
                        End If
                    End If

                    logControllerMessageAndAddToStatusBox(strMessage)
                    objLog.TraceLog(strMessage, "Alarm Log")
                Else
                    ' On "No", today's drill schedule is reloaded so that drills paused by the
                    ' alarm come back.
                    blnAllClearIsRunning = False
                    'Resume automatic bell/Alarm drill if applied
                    If Not LoadDayDrillScheduleAndSetupTimer(Today, True) Then
                        logControllerMessageAndAddToStatusBox("No more alarm drills today.")
                    End If
                    PromptAndRunAllClear = True

                End If

            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* PromptAndRunAllClear() Exception: " & ex.Message)
            objLog.TraceLog("* PromptAndRunAllClear() Exception: " & ex.Message, "Alarm Log")

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Stops an alarm only if it was raised by a mobile alarm user. Local and drill alarms are
    ''' left running.
    ''' </summary>
    Protected Sub StopAlarmByMobileUser()
        If blnControllerIsClosing = True Then Exit Sub

        ' Calls from a non-UI thread re-enter this method on the form's thread. Control.Invoke
        ' blocks the caller until it returns.
        If lstboxStatus.InvokeRequired Then
            Dim d As New StopAlarmByMobileUserCallback(AddressOf StopAlarmByMobileUser)
            Me.Invoke(d, New Object() {strMessage})
        Else

            ' This local hides the field of the same name. The field is only what is handed to
            ' Invoke.
            Dim strMessage As String
            strMessage = "The alarm is stopped by a mobile alarm user."

            Try
                If blnIsMobileAlarmUser AndAlso StopAlarm() Then

                    logControllerMessageAndAddToStatusBox(strMessage)
                    objLog.TraceLog(strMessage, "Alarm Log")
                    blnIsMobileAlarmUser = False
                    'resume drill and timetable automatically in 2 milliseconds if timetable is paused before
                    AutoResumeDrillScheduleAndBellTimetableInGivenInterval(2)


                End If

            Catch ex As Exception
                logControllerMessageAndAddToStatusBox("* StopAlarmByMobileUser() Exception: " & ex.Message)
                objLog.TraceLog("* StopAlarmByMobileUser() Exception: " & ex.Message, "Alarm Log")

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Run All-Clear by an authorized mobile alarm user or drill
    ''' stop alarm and restart drill and pause timetable
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub RunAllClearByMobileOrDrill()
        ' Ends a mobile-user alarm or a running drill and then runs All Clear. Anything else,
        ' such as a local alarm, is ignored.
        If blnControllerIsClosing = True Then Exit Sub

        If lstboxStatus.InvokeRequired Then
            Dim d As New RunAllClearByMobileOrDrillCallback(AddressOf RunAllClearByMobileOrDrill)
            Me.Invoke(d, New Object() {strMessage})
        Else

            'check if a drill is running and stop it first

            Dim blnIsMobileAllClear As Boolean = False, blnIsMobileAlarm As Boolean = False
            Dim strMessage As String = ""
            Try
                'is alarm by mobile alarm user or a drill running?
                If blnIsMobileAlarmUser Or blnDrillIsRunning Then
                    'if yes,
                    PauseBellTimetableAndDrillScheduleAutomatically()

                    If StopAlarm() Then
                        'remember source and return if user wants to stop the alarm

                        If blnIsMobileAlarmUser Then
                            ' The source is copied before the flags are cleared. The exception
                            ' handler uses it to decide whether to write to the Alarm Log.
                            blnIsMobileAlarm = blnIsMobileAlarmUser
                            blnIsMobileAlarmUser = False
                            ' Cleared so that the next mobile alarm request is accepted.
                            blnIsMobileAlarmControlSet = False
                            If blnIsMobileAllClearRequest Then
                                strMessage = "All-Clear is run by a mobile alarm user."
                                blnIsMobileAllClear = blnIsMobileAllClearRequest
                                blnIsMobileAllClearRequest = False
                            Else
                                'Stop alarm by mobile


                                strMessage = "The alarm is stopped by a mobile alarm user."
                                logControllerMessageAndAddToStatusBox(strMessage)
                                objLog.TraceLog(strMessage, "Alarm Log")
                                blnIsMobileAlarmUser = False
                                ' A plain mobile stop resumes the timetable and drill schedule
                                ' at once, as StopAlarmByMobileUser does.
                                AutoResumeDrillScheduleAndBellTimetableInGivenInterval(2)
                                Exit Sub
                            End If
                        ElseIf blnDrillIsRunning Then
                            strMessage = "All-Clear is run by a scheduled drill."
                        End If


                        logControllerMessageAndAddToStatusBox(strMessage)
                        objLog.TraceLog(strMessage, "Alarm Log")
                        'run all-clear if it is set up
                        'verify if all clear is setup
                        If blnAllClearIsSetup Then
                            ' StopAlarm has cleared blnAlarmIsRunning, so "All Clear" reaches
                            ' the runners unchanged. This path uses the bell/audio alarm
                            ' runners, not StartAllClear. Their pause clears
                            ' blnAllClearIsRunning, so it is set once they have run.
                            If StartEmergencyAlarmOrAllClear("All Clear") Then
                                blnAllClearIsRunning = True
                                strMessage = "All Clear started."

                            Else
                                strMessage = "* Warming: Running All Clear failed."
                            End If
                        Else
                            strMessage = "All-Clear is not set up yet."

                        End If
                        logControllerMessageAndAddToStatusBox(strMessage)
                        objLog.TraceLog(strMessage, "Alarm Log")

                        'resume drill and timetable automatically in 10000 milliseconds if timetable is paused automatically before
                        AutoResumeDrillScheduleAndBellTimetableInGivenInterval(10000)
                    End If

                End If

            Catch ex As Exception
                logControllerMessageAndAddToStatusBox("* RunAllClearByMobileOrDrill() Exception: " & ex.Message)
                If blnIsMobileAlarm Then objLog.TraceLog("* RunAllClearByMobileOrDrill() Exception: " & ex.Message, "Alarm Log")

            End Try

        End If

    End Sub


    ''' <summary>
    ''' an event for CleareAlarm button, clear alarm
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnClearAlarm_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClearAlarm.Click
        ' Stops whatever is running, checked in priority order: emergency alarm, then drill,
        ' then All Clear. With nothing running it offers All Clear instead.
        Dim blnWasMobileAlarmUser As Boolean
        Dim strMessage As String = "" 'clear message

        'clear program what ever is running: fire, lockdown, all clear, bell drill, or alarm drill
        'seperate by name in case need specific name for logging purposes

        ' Saved before any flag changes. The exception handler logs to the Alarm Log only for
        ' alarms that came from a mobile user.
        blnWasMobileAlarmUser = blnIsMobileAlarmUser

        Dim blnIsAlarm = False, blnIsDrill = False, blnIsAllClear = False

        Try
            'confirm clear running task
            If blnAlarmIsRunning Then
                If MessageBox.Show("Are you sure you want to stop the emergency alarm?", "Confirm Stopping Alarm", MessageBoxButtons.YesNo) = DialogResult.No Then
                    Exit Sub
                End If

                strMessage = "Alarm is stopped by a local user."


                blnIsAlarm = True
            ElseIf blnDrillIsRunning Then
                If MessageBox.Show("Are you sure you want to cancel the drill?", "Confirm Cancelling the Drill", MessageBoxButtons.YesNo) = DialogResult.No Then
                    Exit Sub
                End If

                strMessage = "Alarm drill is cancelled by a local user."
                blnIsDrill = True
            ElseIf blnAllClearIsRunning Then
                If MessageBox.Show("Are you sure you want to stop All-Clear?", "Confirm Stopping All-Clear", MessageBoxButtons.YesNo) = DialogResult.No Then
                    Exit Sub
                End If
                strMessage = "All-Clear is stopped by a local user"
                blnIsAllClear = True

            Else
                'prompt to run all clear if it is set up and
                PromptAndRunAllClear()
                Exit Sub
            End If

            If blnIsAlarm Or blnIsDrill Or blnIsAllClear Then
                'stop alarm
                If blnWasMobileAlarmUser Then
                    ' Cleared before StopAlarm, so the mobile handlers do not treat this stop
                    ' as theirs.
                    blnIsMobileAlarmUser = False
                End If
                If StopAlarm() Then
                    logControllerMessageAndAddToStatusBox(strMessage)
                    objLog.TraceLog(strMessage, "Alarm Log") 'fire and drill or something else which is interrupted before finished

                    blnAllClearIsRunning = False
                    blnDrillIsRunning = False

                    'run all-clear if it is set up
                    If Not blnIsAllClear Then
                        PromptAndRunAllClear()
                    End If


                    'resume drill and timetable automatically in 10000 milliseconds if timetable is paused before
                    AutoResumeDrillScheduleAndBellTimetableInGivenInterval(10000)

                End If
            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* btnClearAlarm_Click() Exception: " & ex.Message)
            If blnWasMobileAlarmUser Then objLog.TraceLog("* btnClearAlarm_Click() Exception: " & ex.Message, "Alarm Log")

        End Try

    End Sub

    ''' <summary>
    ''' Stops bell, audio and the alarm timers. Only blnAlarmIsRunning is cleared here, and
    ''' callers clear the drill and All Clear flags themselves. Returns False only when an
    ''' exception is thrown.
    ''' </summary>
    Private Function StopAlarm() As Boolean
        'end fire or drill alarm by stopping bell/audio/both completely

        Try
            blnAlarmIsRunning = False

            'stop bell
            TurnOffBellDevice()

            Stop7TimersAndAudioPlayersForClearAlarm()


        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* StopAlarm() Exception: " & ex.Message)
            objLog.TraceLog("StopAlarm() Exception: " & ex.Message, "Alarm Log")
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns the wait in milliseconds from now to the first alarm drill still ahead on
    ''' dtDate. Non-alarm entries are skipped. A negative DrillNum returns 0, and so does an
    ''' exception. Running past the last drill returns -2 * SECONDMILLISECONDS, not -2.
    ''' </summary>
    Private Function GetFirstIntervalForDrillSchedulingTimer(ByVal dtDate As Date) As Long
        GetFirstIntervalForDrillSchedulingTimer = -2 'normal return value should be >0

        Dim dtTemp As Date

        Dim objDrillTypeNameTime As DrillTypeNameTime
        Dim blnContinue As Boolean = True

        Try
            'loop throug the drill list until find first next start time
            If objDayDrillSettings.DrillNum >= 0 Then
                ' Always rescans from the first drill, unlike
                ' GetNextIntervalForDrillSchedulingTimer.
                objDayDrillSettings.ResetIndex()
            Else
                Return 0
            End If

            Do While blnContinue
                objDrillTypeNameTime = objDayDrillSettings.NextDrill

                If objDrillTypeNameTime Is Nothing Then
                    GetFirstIntervalForDrillSchedulingTimer = -2 'end of drills
                    lngDrillRingMilliSeconds = -1
                    blnContinue = False
                Else
                    If objDrillTypeNameTime.IsAlarm Then
                        ' The date and the drill time are joined as text and parsed back, so
                        ' this depends on the current culture reading its own format.
                        dtTemp = Convert.ToDateTime(dtDate & " " & objDrillTypeNameTime.Time)

                        Dim tsDifference As TimeSpan

                        tsDifference = dtTemp.Subtract(Now)
                        'assuming tsDiffencece will not be 24 hours, for safty reasons
                        GetFirstIntervalForDrillSchedulingTimer = tsDifference.Hours * HOURSECONDS + tsDifference.Minutes * MINUTESECONDS + tsDifference.Seconds
                        ' Part-seconds round up so the timer never fires early. For example,
                        ' 4.250 s gives 4 + 1 = 5 s.
                        If tsDifference.Milliseconds > 0 Then GetFirstIntervalForDrillSchedulingTimer = GetFirstIntervalForDrillSchedulingTimer + 1
                        If GetFirstIntervalForDrillSchedulingTimer > 0 Then blnContinue = False
                    End If
                End If
            Loop

            If GetFirstIntervalForDrillSchedulingTimer < 1 And GetFirstIntervalForDrillSchedulingTimer > -2 Then GetFirstIntervalForDrillSchedulingTimer += 1

            If GetFirstIntervalForDrillSchedulingTimer > 0 Then

                Dim strMessage As String = "" 'clear message
                If objDrillTypeNameTime.IsAlarm Then
                    strMessage = objDrillTypeNameTime.Name & " alarm drill start time: " & objDrillTypeNameTime.Time.ToLongTimeString
                End If

                logControllerMessageAndAddToStatusBox(strMessage)
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* GetFirstIntervalForDrillSchedulingTimer() Exception: " & ex.Message)
            Return 0
        End Try

        GetFirstIntervalForDrillSchedulingTimer = GetFirstIntervalForDrillSchedulingTimer * SECONDMILLISECONDS

    End Function

    ''' <summary>
    ''' Returns the wait in milliseconds to the next entry after the current index. There is no
    ''' reset, and non-alarm entries count too. An entry already past gives zero or a negative
    ''' value without advancing further. No entry left gives -1 * SECONDMILLISECONDS.
    ''' </summary>
    Private Function GetNextIntervalForDrillSchedulingTimer() As Long

        Dim dtTime As Date


        GetNextIntervalForDrillSchedulingTimer = -1 'normal return value should be >0

        'find interval betwen start time and time now
        Dim objDrillTypeNameTime As DrillTypeNameTime

        Dim strMessage As String = "" 'clear message

        Try


            'ignore missing time to avoid holing up of counterr
            objDrillTypeNameTime = objDayDrillSettings.NextDrill
            If Not objDrillTypeNameTime Is Nothing Then

                ' Uses Today rather than a passed date, so it only schedules for the current
                ' day.
                dtTime = Convert.ToDateTime(Today & " " & objDrillTypeNameTime.Time)

                Dim tsDifference As TimeSpan
                tsDifference = dtTime.Subtract(Now)
                'assuming tsDiffencece will not be 24 hours, for safty reasons
                GetNextIntervalForDrillSchedulingTimer = tsDifference.Hours * HOURSECONDS + tsDifference.Minutes * MINUTESECONDS + tsDifference.Seconds
                If tsDifference.Milliseconds > 0 Then GetNextIntervalForDrillSchedulingTimer = GetNextIntervalForDrillSchedulingTimer + 1
                If GetNextIntervalForDrillSchedulingTimer > 0 Then


                    If objDrillTypeNameTime.IsAlarm Then
                        strMessage = "Next alarm drill " & objDrillTypeNameTime.Name & " start time: " & objDrillTypeNameTime.Time.ToLongTimeString

                    ElseIf intAlarmDeviceType = 1 Then 'bell only
                        strMessage = objDrillTypeNameTime.Name & " start time: " & objDrillTypeNameTime.Time.ToLongTimeString
                    End If

                End If
            Else
                GetNextIntervalForDrillSchedulingTimer = -1
                lngDrillRingMilliSeconds = -1

                strMessage = "No more alarm drill today."

                ' Once the day's drills run out, the drill pause button is disabled and the
                ' schedule counts as not paused.
                btnPauseOrResumeDrillSchedule.Enabled = False 'disable resume drill schedule button
                blnDrillScheduleIsPaused = False

            End If

            If Not String.IsNullOrEmpty(strMessage) Then
                logControllerMessageAndAddToStatusBox(strMessage)
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* GetNextIntervalForDrillSchedulingTimer() Exception: " & ex.Message)
        End Try
        GetNextIntervalForDrillSchedulingTimer = GetNextIntervalForDrillSchedulingTimer * SECONDMILLISECONDS
    End Function


    ''' <summary>
    ''' Starts a drill only when no alarm and no All Clear is running. Otherwise the drill flag
    ''' is cleared and nothing is changed.
    ''' </summary>
    Private Sub StopBellAndPauseTimetableForDrill()

        Try
            If blnAlarmIsRunning Or blnAllClearIsRunning Then
                blnDrillIsRunning = False
                Exit Sub
            Else
                blnDrillIsRunning = True
            End If

            'stop bell ring and pause timetable
            TurnOffBellDevice()

            If intBellDeviceType = 3 Then 'Bell and Audio file
                ' With bell-and-audio timetables the audio bell is stopped too. Stop halts
                ' playback and close releases the file.
                AxWindowsMediaPlayer.Ctlcontrols.stop()
                AxWindowsMediaPlayer.close()
            End If


            ' The button toggles pause and resume, so it is clicked only while the timetable
            ' is running. Clicking it again would resume.
            If Not blnBellTimetableIsPaused Then btnPauseOrResumeTimetable.PerformClick()

            ' The button's text shows a manual ring is in progress. Clicking it stops that
            ' ring.
            If btnRingOrStopBell.Text = "Stop Bell" Then btnRingOrStopBell.PerformClick()

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* StopBellAndPauseTimetableForDrill() Exception: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Same as the drill version, but it also pauses the drill schedule so a drill cannot start
    ''' during the alarm.
    ''' </summary>
    Private Sub StopBellAndPauseTimetableAndDrillForAlarm()

        Try
            'stop bell ring and pauser timetable, at last pause drill
            TurnOffBellDevice()

            If intBellDeviceType = 3 Then 'Bell and Audio file
                AxWindowsMediaPlayer.Ctlcontrols.stop()
                AxWindowsMediaPlayer.close()
            End If

            If Not blnBellTimetableIsPaused Then btnPauseOrResumeTimetable.PerformClick()
            ' PerformClick raises Click only while the button is enabled and visible. This
            ' button is disabled once the day's drills run out.
            If Not blnDrillScheduleIsPaused Then btnPauseOrResumeDrillSchedule.PerformClick()


            If btnRingOrStopBell.Text = "Stop Bell" Then btnRingOrStopBell.PerformClick()

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* StopBellAndPauseTimetableAndDrillForAlarm() Exception: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' run fire alarm by drill or an authrizes mobile device user
    ''' Pause bell timetable and drill
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub RunFireAlarmByMobileOrDrill()
        ' Raises the fire alarm for a mobile user or a scheduled drill, and runs on the UI
        ' thread.
        Dim strMessage As String = "" 'clear message

        ' Captured before StopAlarm and the flag changes. The message and the mobile-control
        ' reset depend on the request's original source.
        Dim blnIsMobileAlarmRequest As Boolean = blnIsMobileAlarmUser
        Try
            If blnControllerIsClosing = True Then Exit Sub

            If lstboxStatus.InvokeRequired Then
                Dim d As New RunFireAlarmByMobileOrDrillCallback(AddressOf RunFireAlarmByMobileOrDrill)
                Me.Invoke(d, New Object() {strMessage})
                Exit Sub
            End If

            'stop other alarms first
            StopAlarm()


            'running alarm
            blnAlarmIsRunning = True

            If blnDrillIsRunning Then
                PauseOrResumeBellTimetableByDrill()
            ElseIf blnIsMobileAlarmUser Then
                PauseBellTimetableAndDrillScheduleAutomatically()
            End If

            If StartEmergencyAlarmOrAllClear("Fire Alarm") Then
                If blnIsMobileAlarmRequest Then
                    strMessage = "* Fire alarm applied by a mobile alarm user."
                    ' The mobile lock is released only when the alarm started. A failed start
                    ' leaves it set.
                    blnIsMobileAlarmControlSet = False 'reset variable to alow new mobile alarm control
                    objLog.TraceLog(strMessage, "Alarm Log")
                    blnIsMobileAlarmUser = False
                ElseIf blnDrillIsRunning Then
                    strMessage = "* Fire alarm applied by a scheduled drill."
                Else
                    strMessage = "Error: * Fire alarm applied unexpectedly."
                End If

                logControllerMessageAndAddToStatusBox(strMessage)

            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* RunFireAlarmByMoblieOrDrill() Exception: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Lockdown counterpart of RunFireAlarmByMobileOrDrill, with the same order of steps and
    ''' flag rules.
    ''' </summary>
    Protected Sub RunLockdownAlarmByMobileOrDrill()
        Dim strMessage As String = "" 'clear message

        ' Captured before StopAlarm and the flag changes, for the same reason as in the fire
        ' handler.
        Dim blnIsMobileAlarmRequest As Boolean = blnIsMobileAlarmUser
        Try
            If blnControllerIsClosing = True Then Exit Sub

            If lstboxStatus.InvokeRequired Then
                Dim d As New RunLockdownAlarmByMobileOrDrillCallback(AddressOf RunLockdownAlarmByMobileOrDrill)
                Me.Invoke(d, New Object() {strMessage})
            Else
                'stop other alarms first
                StopAlarm()


                'running alarm
                blnAlarmIsRunning = True

                If blnDrillIsRunning Then
                    PauseOrResumeBellTimetableByDrill()
                ElseIf blnIsMobileAlarmUser Then
                    PauseBellTimetableAndDrillScheduleAutomatically()
                End If

                If StartEmergencyAlarmOrAllClear("Lockdown Alarm") Then
                    If blnIsMobileAlarmRequest Then
                        strMessage = "* Lockdown alarm applied by a mobile alarm user."
                        blnIsMobileAlarmControlSet = False 'reset variable to alow new mobile alarm control
                        objLog.TraceLog(strMessage, "Alarm Log")
                        blnIsMobileAlarmUser = False
                    ElseIf blnDrillIsRunning Then
                        strMessage = "* Lockdown alarm applied by a scheduled drill."
                    Else
                        strMessage = "Error: * Lockdown alarm applied unexpectedly."
                    End If

                    logControllerMessageAndAddToStatusBox(strMessage)

                End If
            End If


        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* LockdownAlarmRunByMoblieOrDrill() Exception: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' A local fire alarm takes over from any running alarm, drill or mobile request.
    ''' </summary>
    Private Sub btnFire_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFire.Click


        Try
            If MessageBox.Show("Are you sure you want to run Fire alarm?", "Confirm Fire Alarm", MessageBoxButtons.YesNo) <> System.Windows.Forms.DialogResult.Yes Then Exit Sub

            'stop other alarms first
            StopAlarm()

            ' Both flags are cleared so the alarm is not logged or cleared as a mobile or
            ' drill alarm.
            blnIsMobileAlarmUser = False
            'cancele drill if there is any running drill
            blnDrillIsRunning = False

            'running alarm
            blnAlarmIsRunning = True

            PauseBellTimetableAndDrillScheduleAutomatically()

            If StartEmergencyAlarmOrAllClear("Fire Alarm") Then
                logControllerMessageAndAddToStatusBox("* Fire alarm applied by a local user.")

            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* btnFire_Click() Exception: " & ex.Message)
            objLog.TraceLog("btnFire_Click() Exception: " & ex.Message, "Alarm Log")
        End Try

    End Sub

    ''' <summary>
    ''' A local lockdown alarm takes over from any running alarm, drill or mobile request.
    ''' </summary>
    Private Sub btnLockdown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLockdown.Click


        Try
            If MessageBox.Show("Are you sure you want to run Lockdown alarm?", "Confirm Lockdown Alarm", MessageBoxButtons.YesNo) <> System.Windows.Forms.DialogResult.Yes Then Exit Sub

            'stop other alarms first
            StopAlarm()

            ' Both flags are cleared so the alarm is not logged or cleared as a mobile or
            ' drill alarm.
            blnIsMobileAlarmUser = False
            'cancele drill if there is any running drill
            blnDrillIsRunning = False

            'running alarm
            blnAlarmIsRunning = True

            PauseBellTimetableAndDrillScheduleAutomatically()

            If StartEmergencyAlarmOrAllClear("Lockdown Alarm") Then
                logControllerMessageAndAddToStatusBox("* Lockdown alarm applied by a local user.")
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* btnLockdown_Click() Exception: " & ex.Message)
            objLog.TraceLog("btnLockdown_Click() Exception: " & ex.Message, "Alarm Log")
        End Try
    End Sub

End Class
