' Runs the form's day-level scheduling of bells, alarm drills and manual alarms. A periodic check
' timer reloads today's bell timetable, drill schedule, alarm data and system data, but skips
' those parts while they are paused or while an alarm or drill runs. The drill schedule is read
' from the database, armed on DrillSchedulingTimer and then marked adopted. Each drill tick pauses
' the bells, starts a bell pattern through BellSchedulingTimer or an audio alarm, and re-arms for
' the next drill. Resume timers later restore paused schedules. The parts share the running flags,
' objDayDrillSettings, objAlarmBellSettings and lngBellRingMilliSeconds, and use button captions
' as pause state.
Imports System.Data.OleDb
Imports iBell_Plus_Lib

Partial Public Class fenlaLio

   ''' <summary>
   ''' Each tick refreshes today's data in a fixed order: timetable, then drill schedule, then
   ''' alarms and system data. The drill, alarm and system refresh sit inside the timetable's Else
   ''' branch, so nothing is refreshed while the timetable is paused. The static "InfoShown" flags
   ''' let each paused or running message be logged once per stretch. Each flag is reset when its
   ''' condition clears, so the next stretch logs again.
   ''' </summary>
   Private Sub CheckUpdateTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckUpdateTimer.Tick
      ' Static locals keep their value across ticks. This one is declared outside the Try but
      ' behaves the same as the two below.
      Static blnAlarmIsRunningInfoShown As Boolean = False
      Try
         ' Stopped at entry. From 23:58:58 onward it waits 2 minutes, over midnight, before the
         ' next check.
         CheckUpdateTimer.Stop()

         ' The date text is rewritten on every tick, so it rolls over after midnight.
         txtboxDate.Text = Today.ToString("D")

         Static blnTimetableIsPausedInfoShown As Boolean = False
         Static blnDrillScheduleIsPausedInfoShown As Boolean = False

         Dim dtStartUpdateClock As DateTime = CDate(CStr(Today) & " 11:58:58 PM")
         ' Example: a tick at 23:59:30 re-arms for 120000 ms and loads nothing. The next tick
         ' comes at about 00:01:30, when Today already returns the new date.
         If Now >= dtStartUpdateClock Then
            CheckUpdateTimer.Interval = 2 * 60 * 1000
            CheckUpdateTimer.Start()
            Return
         End If

         ' A 50000 ms (50 s) interval. The timer is restarted before any loading, so an exception
         ' in the steps below does not leave the periodic check stopped.
         CheckUpdateTimer.Interval = 50000
         CheckUpdateTimer.Start()

         If blnBellTimetableIsPaused Then
            ' The message is logged only on the first tick of a pause.
            If blnTimetableIsPausedInfoShown <> blnBellTimetableIsPaused Then
               blnTimetableIsPausedInfoShown = blnBellTimetableIsPaused
               logControllerMessageAndAddToStatusBox("The bell timetable is paused. Updating is postponed.")
            End If
         Else
            blnTimetableIsPausedInfoShown = False
            ' The timer for the first bell is re-armed only when the freshly loaded settings are
            ' not already adopted. With zero bells, BellSchedulingTimer is stopped instead. The
            ' status wording depends on whether BellString is empty.
            If LoadDayBellTimetable(Today) Then
               If Not objBellSettings.BellAdopted Then
                  If objBellSettings.NumOfBells > 0 Then
                     SetBellTimerForFirstBell(Today) 'setup first bell using start time

                     If String.IsNullOrEmpty(objBellSettings.BellString) Then
                        lstboxStatus.Items.Add("Today's bell timetable is auto-checked in database.")
                     Else
                        lstboxStatus.Items.Add("Today's bell timetable is auto-updated.")
                     End If

                     lstboxStatus.Items.Add("----------------------------------------------------------------------------------")
                     CheckAndReduceStatusListboxSize()
                  Else
                     BellSchedulingTimer.Stop()
                  End If
               End If  'end if for ~bellSetting.bellAdopted

            Else ' if reading database data is failed
               logControllerMessageAndAddToStatusBox("* Auto-updating today's timetable failed.")
            End If

            ' The drill schedule call returns early, leaving its timer alone, when the row is
            ' already adopted. The polling therefore re-arms drills only after the stored schedule
            ' changes.
            If blnDrillScheduleIsPaused Then
               If blnDrillScheduleIsPausedInfoShown <> blnDrillScheduleIsPaused Then
                  blnDrillScheduleIsPausedInfoShown = blnDrillScheduleIsPaused
                  logControllerMessageAndAddToStatusBox("The drill schedule is paused. Update will be applied afterwards.")
               End If
            Else
               blnDrillScheduleIsPausedInfoShown = False
               LoadDayDrillScheduleAndSetupTimer(Today)
            End If

            ' Alarms and drills share one flag and one message, so the alarm list and system data
            ' are not reloaded during either.
            Dim blnAlarmOrDrillIsRunning As Boolean = blnAlarmIsRunning Or blnDrillIsRunning
            If blnAlarmOrDrillIsRunning Then
               If blnAlarmIsRunningInfoShown <> blnAlarmOrDrillIsRunning Then
                  blnAlarmIsRunningInfoShown = blnAlarmOrDrillIsRunning
                  logControllerMessageAndAddToStatusBox("An alarm/drill is runings. Auto-updating system data and alarm settings will be applied afterwards.")
               End If
            Else
               blnAlarmIsRunningInfoShown = False
               ' These reloads run only when no alarm or drill is running. Otherwise they wait for
               ' a later tick.
               LoadAlarmDataByDeviceTypeAndSetNameList(False)
               UpdateSystemData()
            End If
         End If
      Catch ex As Exception
         logControllerMessageAndAddToStatusBox("CheckUpdateTimer_Tick() Exception: " & ex.Message)
      End Try

   End Sub

   ''' <summary>
   ''' Checks the folder and then the file, logging and returning on either miss. It then shows the
   ''' image. The file is read fully into a MemoryStream first, so the Image depends on that
   ''' in-memory stream rather than on the file on disk.
   ''' </summary>
   Private Sub ChangeTrafficLightImage(ByVal strImageName As String)
      Try
         If Not System.IO.Directory.Exists(strTrafficLightImageFolderPath) Then
            logControllerMessageAndAddToStatusBox("* Error: the " & strTrafficLightImageFolderPath & " folder is not found.")
            Return
         End If

         If Not System.IO.File.Exists(strTrafficLightImageFolderPath & "\" & strImageName) Then
            logControllerMessageAndAddToStatusBox("* Error: the " & strImageName & " file is not found.")
            Return
         End If

         pctrboxIndictorRGY.Image = Image.FromStream(New System.IO.MemoryStream(System.IO.File.ReadAllBytes(strTrafficLightImageFolderPath & "\" & strImageName)))

      Catch ex As Exception
         logControllerMessageAndAddToStatusBox(" ChangeTrafficLightImage() Exception: " & ex.Message)
      End Try
   End Sub

   ''' <summary>
   ''' Refreshes the clock text on every DigitalTimer tick.
   ''' </summary>
   Private Sub DigitalTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DigitalTimer.Tick
      txtboxTime.Text = Now.ToLongTimeString
   End Sub

   ''' <summary>
   ''' Clears the alarm-running flag and replaces both alarm settings objects with new defaults,
   ''' then loads the alarm names. The result is whatever LoadAlarmDataByDeviceTypeAndSetNameList
   ''' returns. If that call throws, blnReturn is still False.
   ''' </summary>
   Private Function InitialiseAlarmOptions() As Boolean
        Dim blnReturn As Boolean = False
        Try
            blnAlarmIsRunning = False

            objAlarmBellSettings = New AlarmBellSettings
            objAlarmAudioSettings = New AlarmAudioSettings

            blnReturn = LoadAlarmDataByDeviceTypeAndSetNameList(False) 'load alarm names

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* InitialiseAlarmOptions() Exception: " & ex.Message)
            Return blnReturn
        End Try

        Return blnReturn
    End Function

   ''' <summary>
   ''' Reads the drill row for dtDate and the device kind through spGetAlarmDrillByDateAndType,
   ''' using only the first row. It builds objDayDrillSettings, arms DrillSchedulingTimer, then
   ''' marks the row adopted through spUpdateAlarmDrillAdopted. It returns True when the row is
   ''' loaded or skipped as already adopted. It returns False when there are no rows or a step
   ''' fails.
   ''' </summary>
   Private Function LoadDayDrillScheduleAndSetupTimer(ByVal dtDate As DateTime, Optional ByVal blnRestartDrillSchedulingTimer As Boolean = False) As Boolean
      ' Forces a full load on the first call in the process's lifetime, whatever the adopted
      ' state.
      Static blnIsFirstTimeToLoad As Boolean = True
      Dim blnLoadingReturn As Boolean = False

      Try
         Dim blnFoundRow As Boolean = False
         Dim strDrillSettings As String
         Dim intDrillSettingID As Integer
         Dim blnIsBellAlarm As Boolean = True

         'use a new proc
         Dim dbConPlus As OleDbConnection = New OleDbConnection(strDbConnectionString)
         Dim dbCmdPlus As OleDbCommand = New OleDbCommand
         dbCmdPlus.Connection = dbConPlus

         'With Parameters
         dbCmdPlus.CommandText = "EXECUTE spGetAlarmDrillByDateAndType"

         'Param: [@inDrillDate]
         Dim dbParamSearchDate As OleDbParameter = New OleDbParameter
         ' OleDb binds parameters by the order of the Add calls, not by ParameterName. The order
         ' of these Adds must match the stored query's parameter order.
         With dbParamSearchDate
            .ParameterName = "inDrillDate"
            .OleDbType = OleDbType.Date
            .Size = 20
            .Value = dtDate
         End With
         dbCmdPlus.Parameters.Add(dbParamSearchDate)

         Dim blnIsBellDeviceType As Boolean = False

         ' Only ePfMiniBell queries bell rows. ePfMiniAudio and ePfMiniAudioAndBell both pass
         ' False and get audio drill rows.
         If intAlarmDeviceType = ScreeningSettings.ControllerType.ePfMiniBell Then
            blnIsBellDeviceType = True
         End If

         'Param: [@inIsBellAlarm]
         Dim dbParamIsBellAlarm As OleDbParameter = New OleDbParameter
         With dbParamIsBellAlarm
            .ParameterName = "inIsBellAlarm"
            .OleDbType = OleDbType.Boolean
            .Size = 20
            .Value = blnIsBellDeviceType
         End With
         dbCmdPlus.Parameters.Add(dbParamIsBellAlarm)

         'Reader
         blnIsBellAlarm = True
         Dim strDrillDateDescription As String = ""

         Dim blnSettingsAdopted As Boolean = False

         Try
            dbConPlus.Open()
            blnDatabaseIsAccessible = True

            Dim AlarmDrillsReader As OleDbDataReader = dbCmdPlus.ExecuteReader

            ' Only the first row is read. Any further rows returned by the query are ignored.
            If AlarmDrillsReader.HasRows And AlarmDrillsReader.FieldCount > 0 Then
               AlarmDrillsReader.Read()

               blnSettingsAdopted = CBool(AlarmDrillsReader("Settings_Adopted"))
               Dim strLogInfo As String = ""

               ' There are three cases. A first call always loads, and a restart request always
               ' reloads. A plain periodic call skips an adopted row and returns True at once
               ' without touching the timer.
               If blnIsFirstTimeToLoad Then
                  strLogInfo = "Loading drill schedule on " & dtDate.ToShortDateString
                  blnIsFirstTimeToLoad = False
               ElseIf blnRestartDrillSchedulingTimer Then
                  strLogInfo = "Reloading drill schedule on " & dtDate.ToShortDateString & " and restarting Drill scheduling timer"
               Else
                  If blnSettingsAdopted Then
                     ' The shared close calls below are skipped on this path, so the reader and
                     ' connection are closed here.
                     AlarmDrillsReader.Close()
                     dbConPlus.Close()
                     Return True

                  Else
                     strLogInfo = "Loading drill schedule on " & dtDate.ToShortDateString
                  End If
               End If

               logControllerMessageAndAddToStatusBox(strLogInfo)

               ' The schedule is emptied before the flag check. If the row's IsBell_Alarm differs
               ' from the device kind, the schedule stays empty, blnFoundRow stays False and the
               ' timer is left as it was.
               objDayDrillSettings = New DayDrillSettings()

               'only keep the info of the latest drill schedule 
               If AlarmDrillsReader("IsBell_Alarm") = blnIsBellDeviceType Then
                  blnFoundRow = True

                  ' This ID is the one later passed to spUpdateAlarmDrillAdopted.
                  intDrillSettingID = CInt(AlarmDrillsReader("ID"))
                  blnIsBellAlarm = CBool(AlarmDrillsReader("IsBell_Alarm"))
                  strDrillSettings = CStr(AlarmDrillsReader("Drill_Settings"))
                  'store drill info of the curr-day according to screen
                  objDayDrillSettings = New DayDrillSettings(blnIsBellAlarm, strDrillSettings)
               End If

               AlarmDrillsReader.Close()
               dbConPlus.Close()


               'setup drill scheduling timer 
               If blnFoundRow Then
                  DrillSchedulingTimer.Stop()

                  ' A positive value is used as the timer interval for the first remaining drill.
                  ' A value of zero or less means no drill remains today, so the timer stays
                  ' stopped, the pause button is disabled and the pause flag is cleared.
                  Dim lngMilliSeconds As Long = GetFirstIntervalForDrillSchedulingTimer(dtDate)
                  If lngMilliSeconds > 0 Then
                     DrillSchedulingTimer.Interval = lngMilliSeconds
                     DrillSchedulingTimer.Start()
                     strDrillDateDescription = "Today's drill schedule is loaded and its timer is set up."
                     btnPauseOrResumeDrillSchedule.Enabled = True
                  Else
                     DrillSchedulingTimer.Stop()
                     strDrillDateDescription = "No more alarm drill today."
                     btnPauseOrResumeDrillSchedule.Enabled = False
                     blnDrillScheduleIsPaused = False
                  End If

               End If

               If Not String.IsNullOrEmpty(strDrillDateDescription) Then logControllerMessageAndAddToStatusBox(strDrillDateDescription)

               ' True is returned even when no matching row was found, because the query itself
               ' succeeded.
               blnLoadingReturn = True

            Else
               ' With no rows, the schedule is emptied and the pause button disabled. The function
               ' returns False without running the adopted update.
               dbConPlus.Close()

               btnPauseOrResumeDrillSchedule.Enabled = False

               objDayDrillSettings = New DayDrillSettings()

               Return False

            End If

         Catch exOleDb As Exception
            ' A failed open or read marks the database inaccessible. Exit Function then returns
            ' the function's default value, False.
            dbConPlus.Close()
            blnDatabaseIsAccessible = False

            lstboxStatus.Items.Add("* Error: loading alarm drill schedule failed.")
            lstboxStatus.Items.Add("Please ensure AlarmDrills datatable is closed.")
            logControllerMessageAndAddToStatusBox("* LoadDayDrillScheduleAndSetupTimer() Exception 1: " & exOleDb.Message)

            Exit Function
         End Try

         'update latest drill as adopted
         Try
            ' Runs after every full load, including reloads, so later periodic calls take the
            ' early-return path above. The connection closed earlier is reused and reopened here.
            dbCmdPlus = New OleDbCommand
            dbCmdPlus.Connection = dbConPlus

            'With Parameters
            dbCmdPlus.CommandText = "EXECUTE spUpdateAlarmDrillAdopted"

            'Param: [@ID]
            Dim dbParamDrillSettingID = New OleDbParameter
            With dbParamDrillSettingID
               .ParameterName = "inID"
               .OleDbType = OleDbType.Integer
               .Size = 20
               .Value = intDrillSettingID
            End With
            dbCmdPlus.Parameters.Add(dbParamDrillSettingID)

            'Param: [@inSettingsAdopted]
            Dim dbParamSettingsAdopted As OleDbParameter = New OleDbParameter
            With dbParamSettingsAdopted
               .ParameterName = "inSettingsAdopted"
               .OleDbType = OleDbType.Boolean
               .Size = 20
               .Value = True
            End With
            dbCmdPlus.Parameters.Add(dbParamSettingsAdopted)

            'Param: [@update_date]
            Dim dbParamUpdate_Date As OleDbParameter = New OleDbParameter
            With dbParamUpdate_Date
               .ParameterName = "inUpdateDate"
               .OleDbType = OleDbType.Date
               .Size = 20
               ' The stored update date is the current day, not dtDate.
               .Value = Today.Date
            End With
            dbCmdPlus.Parameters.Add(dbParamUpdate_Date)

            dbConPlus.Open()
            dbCmdPlus.ExecuteNonQuery()
            dbConPlus.Close()

         Catch ex2 As Exception
            dbConPlus.Close()
            logControllerMessageAndAddToStatusBox("* LoadDayDrillScheduleAndSetupTimer() Exception 2: " & ex2.Message)
            ' On failure the schedule and timer set above stay in effect. Because the row stays
            ' unadopted, the next periodic call loads it again.
            Return False
         End Try

      Catch ex As Exception
         logControllerMessageAndAddToStatusBox("* LoadDayDrillScheduleAndSetupTimer() Exception 3: " & ex.Message)
         Return False
      End Try

      Return blnLoadingReturn

   End Function

   ''' <summary>
   ''' Compares names case-insensitively and returns the first match. It returns Nothing when the
   ''' list is empty, nothing matches, or the comparison throws, for example on a Nothing name.
   ''' </summary>
   Public Function GetBellAlarmNamePatternByName(ByVal strName As String) As BellAlarmNamePattern
      Try
         If ltBellAlarmNamePattern.Count > 0 Then
            For Each objPattern As BellAlarmNamePattern In ltBellAlarmNamePattern
               If objPattern.Name.ToLower = strName.ToLower Then
                  'matched alarm name was found, so quit loop
                  Return objPattern
               End If
            Next
         End If
      Catch ex As Exception
         logControllerMessageAndAddToStatusBox("* GetBellAlarmNamePatternByName() Exception: " & ex.Message)
      End Try

      Return Nothing

   End Function

   ''' <summary>
   ''' The loop does not stop at a match, so when names repeat, ignoring case, the last matching
   ''' entry is returned.
   ''' </summary>
   Public Function GetAudioAlarm_AllClearSettingsByName(ByVal strName As String) As AlarmAudioSettings
      Dim objAudioSettings As New AlarmAudioSettings
      Try
         If ltAlarmAudioSettings.Count > 0 Then
            For Each objSettings As AlarmAudioSettings In ltAlarmAudioSettings
               If objSettings.Name.ToLower = strName.ToLower Then
                  objAudioSettings = objSettings
               End If
            Next
         End If
      Catch ex As Exception
         logControllerMessageAndAddToStatusBox("* GetAudioAlarm_AllClearSettingsByName() Exception: " & ex.Message)
      End Try

      Return objAudioSettings
   End Function

   'Pause the bell timetable and drill schedule for a limited time when an alarm drill starts
   'seconds(1000)<-45s(45000)<-1min(60000)<-2min(120000)<-3min(180000)<-4min(240000)
   'for audio alarm clear, stop drill schedule for 1 min, stop bell timetable for 5 min
   'for bell drill (4drills: except for 20-second), stop drill schedule for 1 min, stop bell timetable for 2 min
   'for 20-second bell drill, stop drill schedule and bell timetable for 1 min

   Private Sub ResumeTimetableTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ResumeTimetableTimer.Tick
      ' Works as a one-shot timer. While an alarm runs it returns without re-arming, so the
      ' timetable stays paused until something else resumes it. The button caption serves as the
      ' pause state. PerformClick runs the button's own handler to resume, and only then are the
      ' drill and all-clear flags cleared.
      Try
         ResumeTimetableTimer.Stop()

         If blnAlarmIsRunning Then Return

         If btnPauseOrResumeTimetable.Text = "Resume Bell Timetable" Then
            btnPauseOrResumeTimetable.PerformClick()
            blnDrillIsRunning = False
            blnAllClearIsRunning = False
         End If

      Catch ex As Exception
         logControllerMessageAndAddToStatusBox("* ResumeTimetableTimer() Exception: " & ex.Message)
      End Try
   End Sub

   ''' <summary>
   ''' On an audio-only device the drill flag is cleared first. The timer is armed only while the
   ''' timetable is paused. Each call restarts the countdown, so a later call replaces an earlier
   ''' one: 20000 ms followed by 2 ms resumes after 2 ms.
   ''' </summary>
   Private Sub AutoResumeBellTimetableInGivenInterval(ByVal intMilliSec As Integer)
      If intAlarmDeviceType = ScreeningSettings.ControllerType.ePfMiniAudio Then blnDrillIsRunning = False

      If btnPauseOrResumeTimetable.Text = "Resume Bell Timetable" Then
         ResumeTimetableTimer.Stop()
         ResumeTimetableTimer.Interval = intMilliSec
         ResumeTimetableTimer.Start()
      End If
   End Sub

   ''' <summary>
   ''' Each schedule is armed only if its own caption shows it as paused, and both use the same
   ''' interval.
   ''' </summary>
   Private Sub AutoResumeDrillScheduleAndBellTimetableInGivenInterval(ByVal intMilliSec As Integer)
      If btnPauseOrResumeDrillSchedule.Text = "Resume Drill Schedule" Then
         ResumeDrillScheduleTimer.Stop()
         ResumeDrillScheduleTimer.Interval = intMilliSec
         ResumeDrillScheduleTimer.Start()
      End If

      If btnPauseOrResumeTimetable.Text = "Resume Bell Timetable" Then
         AutoResumeBellTimetableInGivenInterval(intMilliSec)
      End If
   End Sub

   ''' <summary>
   ''' Returns without re-arming while an alarm runs. Otherwise it clears the drill flag before
   ''' calling the shared resume, so the resumed schedules do not see a drill in progress.
   ''' </summary>
   Private Sub ResumeDrillScheduleTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ResumeDrillScheduleTimer.Tick
      Try
         ResumeDrillScheduleTimer.Stop()

         If blnAlarmIsRunning Then Return

         blnDrillIsRunning = False

         ResumeBellTimetableAndDrillScheduleAutomatically()

      Catch ex As Exception
         logControllerMessageAndAddToStatusBox("* ResumeDrillScheduleTimer() Exception: " & ex.Message)
      End Try
   End Sub

   ''' <summary>
   ''' Repeats the rescheduling tail of DrillSchedulingTimer_Tick for the path where a bell drill's
   ''' pattern is missing. A next drill is announced only on audio-only devices, and not when it is
   ''' an All Clear entry.
   ''' </summary>
   Private Sub GetNextDrillAndRestartSchedulingTimer()
      Dim lngMilliSeconds As Long = GetNextIntervalForDrillSchedulingTimer()
      If lngMilliSeconds > 0 Then
         DrillSchedulingTimer.Interval = lngMilliSeconds
         DrillSchedulingTimer.Start()

         If intAlarmDeviceType <> ScreeningSettings.ControllerType.ePfMiniAudio Then Return

         Dim strDrillName As String = objDayDrillSettings.CurrentDrill.Name
         If strDrillName = "All Clear" Or strDrillName = "All Clear (no signal)" Then Return

         lstboxStatus.Items.Add("Next drill " & strDrillName & " alarm start time: " & CStr(objDayDrillSettings.CurrentDrill.Time))
         lstboxStatus.Items.Add("---------------------------------------------------------------------------------")

         CheckAndReduceStatusListboxSize()
      Else
         'For audio alarm device, day drill session is ended, resume bell timetable
         If intAlarmDeviceType = ScreeningSettings.ControllerType.ePfMiniAudio Then
            blnDrillIsRunning = False
            ' A wait of 10 * 1000 = 10000 ms, or 10 s, after the day's last drill before the
            ' timetable resumes.
            AutoResumeBellTimetableInGivenInterval(10 * 1000)
         End If
      End If
   End Sub

   ''' <summary>
   ''' The timer is stopped and the bells paused before the drill runs. The drill that fires is read
   ''' from CurrentItem. After GetNextIntervalForDrillSchedulingTimer, CurrentDrill is reported as
   ''' the next drill, and the timer is re-armed with the returned interval.
   ''' </summary>
   Private Sub DrillSchedulingTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles DrillSchedulingTimer.Tick
      Try
         DrillSchedulingTimer.Stop()

         'stop bell and drill schedule in such a status
         StopBellAndPauseTimetableForDrill()

         Dim strDrillName As String = objDayDrillSettings.CurrentItem.Name
         Dim blnDrillIsAllClear As Boolean = False

         ' A case-insensitive match on the silent all-clear. No sound is started, and a 2 ms
         ' resume restores the timetable almost at once if it is paused.
         If strDrillName.ToLower = "All Clear (no signal)".ToLower Then
            blnDrillIsAllClear = True
            blnDrillIsRunning = False
            logControllerMessageAndAddToStatusBox("The alarm drill finished.")
            AutoResumeBellTimetableInGivenInterval(2) 'resume bell timtable in 2 millisec
         End If

         'Run bell drills
         If objDayDrillSettings.IsBellMode Then
            'run a bell drill
            If Not blnDrillIsAllClear Then
               ' In bell mode the drill name must match a stored bell pattern. Otherwise the drill
               ' is skipped.
               Dim objAlarmBellNamePattern As BellAlarmNamePattern = GetBellAlarmNamePatternByName(strDrillName)

               If objAlarmBellNamePattern IsNot Nothing Then
                  objAlarmBellSettings = New AlarmBellSettings(objAlarmBellNamePattern.Name, objAlarmBellNamePattern.Pattern)
               Else
                  logControllerMessageAndAddToStatusBox("* The alarm drill: " & strDrillName & " is not set up.") 'should not happen
                  ' The next drill is still scheduled.
                  GetNextDrillAndRestartSchedulingTimer()
                  Return
               End If

               ' The BellSchedulingTimer handler uses lngBellRingMilliSeconds, so it is set before
               ' the 2 ms start.
               lngBellRingMilliSeconds = objAlarmBellSettings.NextBellItem.RingDurationMilliSec
               'initially, ringdurationmillisec is 1000 (or 1 sec)

               BellSchedulingTimer.Interval = 2 'start now
               BellSchedulingTimer.Start()

            End If

         Else 'For audio alarm drill
            'Run audio alarm 
            'Could use either blnDrillIsAllClear or: GetAudioAlarm_AllClearSettingsByName
            StopAudioAlarm()

            If Not blnDrillIsAllClear Then
               ' An exact-case "All Clear" starts a 2 * 10 * 1000 = 20000 ms, or 20 s, countdown
               ' to resume the timetable. Other names only log.
               objAlarmAudioSettings = GetAudioAlarm_AllClearSettingsByName(strDrillName)

               If StartAudioAlarm(objAlarmAudioSettings) Then
                  If strDrillName = "All Clear" Then
                     logControllerMessageAndAddToStatusBox(strDrillName & " started...")
                     'resume bell timtable in given seconds
                     AutoResumeBellTimetableInGivenInterval(2 * 10 * 1000)
                  Else
                     logControllerMessageAndAddToStatusBox(strDrillName & " drill alarm started...")
                  End If
               End If

               'start bell play for audio alarm system as well
               If intAlarmDeviceType = ScreeningSettings.ControllerType.ePfMiniAudioAndBell Then
                  ' On combined devices the same drill also rings the bell, using the stored
                  ' pattern when one exists.
                  Dim objAlarmBellNamePattern As BellAlarmNamePattern = GetBellAlarmNamePatternByName(strDrillName)

                  If objAlarmBellNamePattern IsNot Nothing Then
                     objAlarmBellSettings = New AlarmBellSettings(objAlarmBellNamePattern.Name, objAlarmBellNamePattern.Pattern)
                     lngBellRingMilliSeconds = objAlarmBellSettings.NextBellItem.RingDurationMilliSec
                  Else
                     logControllerMessageAndAddToStatusBox("* The bell alarm drill: " & strDrillName & " is not set up. So use a default bell instead.")  'should not happen
                     objAlarmBellSettings = New AlarmBellSettings
                     ' Default ring lengths: 10 * 10000 = 100000 ms (100 s) for All Clear and 6 *
                     ' 10000 = 60000 ms (60 s) for other drills.
                     If strDrillName = "All Clear" Then
                        lngBellRingMilliSeconds = 10 * 10000
                     Else
                        lngBellRingMilliSeconds = 6 * 10000
                     End If
                  End If

                  BellSchedulingTimer.Interval = 2        'start now
                  BellSchedulingTimer.Start()
               End If

            End If

         End If

         ' Reached after every drill, including the silent all-clear. It is not reached when a
         ' missing bell pattern already rescheduled and returned.
         Dim lngMilliSeconds As Long = GetNextIntervalForDrillSchedulingTimer()
         If lngMilliSeconds > 0 Then
            DrillSchedulingTimer.Interval = lngMilliSeconds
            DrillSchedulingTimer.Start()

            If intAlarmDeviceType = ScreeningSettings.ControllerType.ePfMiniAudio Then
               Dim strDrillName2 As String = objDayDrillSettings.CurrentDrill.Name
               If strDrillName2 = "All Clear" Or strDrillName2 = "All Clear (no signal)" Then Return

               lstboxStatus.Items.Add("Next drill " & strDrillName2 & " alarm start time: " & CStr(objDayDrillSettings.CurrentDrill.Time))

               lstboxStatus.Items.Add("---------------------------------------------------------------------------------")

               CheckAndReduceStatusListboxSize()
            End If
         Else
            'For audio alarm device, day drill session is ended, resume bell timetable
            If intAlarmDeviceType = ScreeningSettings.ControllerType.ePfMiniAudio Then
               blnDrillIsRunning = False
               AutoResumeBellTimetableInGivenInterval(10 * 1000)
            End If
         End If

      Catch ex As Exception
         ' The timer was stopped at entry and is not re-armed here, so no further drill fires
         ' until the schedule is reloaded with a restart.
         logControllerMessageAndAddToStatusBox("* DrillSchedulingTimer_Tick() Exception: " & ex.Message)
         blnAllClearIsRunning = False
         blnDrillIsRunning = False
      End Try
   End Sub

#Region "RunAlarms - Bell"

   ''' <summary>
   ''' The start button is enabled only while a name is selected.
   ''' </summary>
   Private Sub lstboxAlarmNames_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstboxAlarmNames.SelectedIndexChanged
      If lstboxAlarmNames.SelectedItems.Count > 0 Then
         btnStartAlarm.Enabled = True
      Else
         btnStartAlarm.Enabled = False
      End If
   End Sub

   ''' <summary>
   ''' A double-click goes through the same confirmation dialog as the button.
   ''' </summary>
   Private Sub lstboxAlarmNames_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstboxAlarmNames.DoubleClick
      If lstboxAlarmNames.SelectedItems.Count = 0 Then Return
      btnStartAlarm.PerformClick()
   End Sub

   ''' <summary>
   ''' Order of steps: confirm, stop any running alarm, pause both schedules, set the flags, then
   ''' start. If the start fails, only the alarm flag is cleared and the schedules stay paused.
   ''' Declining the dialog changes nothing.
   ''' </summary>
   Private Sub btnStartAlarm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartAlarm.Click
      Try
         If lstboxAlarmNames.SelectedItems.Count > 0 Then
            Dim strMessage As String = "Are you sure you want to run an alarm?"

            If MessageBox.Show(strMessage, "Confirm Running an Alarm", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then

               If blnAlarmIsRunning Then
                  StopAlarm() 'stop all current alarm activity
               End If

               PauseBellTimetableAndDrillScheduleAutomatically()  'drill schedule or bell timetable

               Dim strAlarmName As String = CStr(lstboxAlarmNames.SelectedItem)

               blnIsMobileAlarmUser = False
               blnDrillIsRunning = False
               ' The flag is set before starting. Both resume timer ticks return early while it is
               ' True, so the schedules stay paused for the whole alarm.
               blnAlarmIsRunning = True
               blnDrillIsRunning = False 'resuming alarm is not drill
               blnAllClearIsRunning = False

               If StartEmergencyAlarmOrAllClear(strAlarmName) Then
                  logControllerMessageAndAddToStatusBox(strAlarmName & " was started by local user.")
               Else
                  logControllerMessageAndAddToStatusBox(strAlarmName & " failed which was started by local user.")
                  blnAlarmIsRunning = False
               End If

               Return

            End If

         Else
            ' Without a selection a modeless message is shown and no alarm starts.
            objLog.ModelessDisplayAndLog("Please select an alarm name in the above list " & vbCrLf & _
            "or double click on an alarm name to start immediately.", "Controller Plus Log")
            Return
         End If

      Catch ex As Exception
         logControllerMessageAndAddToStatusBox("* btnStartAlarm_Click() Exception: " & ex.Message)
         objLog.TraceLog("btnStartAlarm_Click() Exception: " & ex.Message, "Alarm Log")
      End Try

   End Sub

   ''' <summary>
   ''' The function name holds the return value. It is False by default, and every Exit Function
   ''' returns False. Both schedules are paused before the lookup, even when the name then turns out
   ''' unknown. The outcome depends on the device and whether a pattern exists: a stored pattern, a
   ''' continuous bell on combined devices, or an error.
   ''' </summary>
   Private Function RunBellAlarm(ByVal strAlarmName As String) As Boolean
      RunBellAlarm = False 'as default value
      Try

         PauseBellTimetableAndDrillScheduleAutomatically()  'drill schedule or bell timetable

         Dim objAlarmBellNamePattern As BellAlarmNamePattern = GetBellAlarmNamePatternByName(strAlarmName)

         If objAlarmBellNamePattern IsNot Nothing Then
            objAlarmBellSettings = New AlarmBellSettings(objAlarmBellNamePattern.Name, objAlarmBellNamePattern.Pattern)

         ElseIf intAlarmDeviceType = ScreeningSettings.ControllerType.ePfMiniAudioAndBell Then
            ' With no pattern the bell rings on until the alarm is stopped.
            TurnOnBellDevice()
            Return True
         Else
            logControllerMessageAndAddToStatusBox("* Error: The alarm: " & strAlarmName & " is not set up.")  'should not happen
            Exit Function
         End If

        ' Needs at least one ring/pause pair and a non-Nothing NextBellItem. The duration then
        ' comes from CurrentBellItem, read after NextBellItem.
        If objAlarmBellSettings.RingPausePairNum > 0 Then
            Dim objNextBellRingItem As AlarmBellRingAndPauseDuration = objAlarmBellSettings.NextBellItem
            If objNextBellRingItem IsNot Nothing Then
               'start alarm bell device now
               'Crucial code for BellSchedulingTimer.Interval (for exact drill length)
               lngBellRingMilliSeconds = objAlarmBellSettings.CurrentBellItem.RingDurationMilliSec
               ' A 2 ms interval makes BellSchedulingTimer fire on the next timer message, so the
               ' bell starts at once.
               BellSchedulingTimer.Interval = 2 'start now
               BellSchedulingTimer.Start()
               Return True
            Else
               logControllerMessageAndAddToStatusBox("* Error: The alarm: " & strAlarmName & " is not set up.")  'should not happen 
               Exit Function
            End If

         Else
            logControllerMessageAndAddToStatusBox("* Error: The alarm: " & strAlarmName & " is not set up.")
            Exit Function
         End If

      Catch ex As Exception
         ' An exception leaves the result False.
         logControllerMessageAndAddToStatusBox("* RunBellAlarm() Exception: " & ex.Message)
      End Try
   End Function

   ''' <summary>
   ''' Unlike RunBellAlarm, this does not pause the schedules. It overwrites the shared
   ''' objAlarmAudioSettings and returns True only when StartAudioAlarm reports success.
   ''' </summary>
   Private Function RunAudioAlarm(ByVal strAlarmName As String) As Boolean
      RunAudioAlarm = False 'as default value
      ' GetAudioAlarm_AllClearSettingsByName never returns Nothing. An unknown name passes empty
      ' settings to StartAudioAlarm.
      objAlarmAudioSettings = GetAudioAlarm_AllClearSettingsByName(strAlarmName)

      If StartAudioAlarm(objAlarmAudioSettings) Then Return True

   End Function
#End Region

End Class
