Imports System.Data.OleDb
Imports System.Threading
Imports System.Media
Imports AxWMPLib
Imports WMPLib
Imports System.Management
Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.IO
Imports System.Math
Imports iBell_Plus_Lib

Partial Public Class fenlaLio
    Inherits System.Windows.Forms.Form

#Region "Form and Control Events and Timers:"

    ''' <summary>
    '''   The click event handler allows administrators to stop the drill schedule.
    ''' </summary>
    Private Sub btnPauseOrResumeDrillSchedule_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPauseOrResumeDrillSchedule.Click

        Try

            ' The button text doubles as the pause/resume state, so the text checked here must
            ' match the text set below.
            If btnPauseOrResumeDrillSchedule.Text = "Pause Drill Schedule" Then

                Dim strPauseDrillSchedulingNote As String = "* The drill schedule is paused "

                ' Pausing during an emergency alarm needs no login. The timetable and drill
                ' schedule are paused together.
                If blnAlarmIsRunning = True Then
                    strPauseDrillSchedulingNote &= "for running an emergency alarm."
                    PauseBellTimetableAndDrillScheduleAutomatically()

                Else
                    'If Not blnAlarmIsRunning = True, request loging.
                    objLogin = New fclsLoginControllerPlus(True, False)
                    ' Without an OK login, nothing is paused and the button keeps its text.
                    If Not objLogin.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        logControllerMessageAndAddToStatusBox("Login to pause the drill schedule failed or cancelled.")
                        Exit Sub
                    Else
                        strPauseDrillSchedulingNote &= "by " & objLogin.Username
                    End If

                End If

                blnDrillScheduleIsPaused = True
                btnPauseOrResumeDrillSchedule.Text = "Resume Drill Schedule"
                DrillSchedulingTimer.Stop()

                'If the Drill is running, stop it and resume the timetable.
                If blnDrillIsRunning = True And blnAlarmIsRunning = False Then

                    If StopAlarm() Then
                        blnDrillIsRunning = False
                        PauseBellTimetableAndDrillScheduleAutomatically()

                        logControllerMessageAndAddToStatusBox("The drill is stopped by user.")

                        AutoResumeBellTimetableInGivenInterval(2)
                        ' The resumed message is logged only when the timetable button shows the
                        ' timetable running.
                        If btnPauseOrResumeTimetable.Text = "Pause Bell Timetable" Then
                            logControllerMessageAndAddToStatusBox("The class bell timetable is resumed..")
                        End If

                        CheckAndReduceStatusListboxSize()
                    End If
                End If

                'Show pause schedule balloon tip.
                iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Warning
                iBellControllerIcon.BalloonTipTitle = "iBell Notification:"
                iBellControllerIcon.BalloonTipText = strPauseDrillSchedulingNote
                ' Shown for up to 20000 ms so a pause is hard to miss.
                iBellControllerIcon.ShowBalloonTip(20000)

                'Add status line.
                logControllerMessageAndAddToStatusBox(strPauseDrillSchedulingNote)

            ElseIf btnPauseOrResumeDrillSchedule.Text = "Resume Drill Schedule" Then
                ' Resuming is refused while an alarm runs, so a drill cannot start over the alarm.
                If blnAlarmIsRunning = True Then
                    logControllerMessageAndAddToStatusBox("An emergency alarm is running. The drill schedule cannot be resumed until the alarm is finished or cleared.")
                    Exit Sub
                End If

                Dim strMsg As String = ""

                ' Resuming reloads today's drills. If none are left, the button is disabled but
                ' still switched back to its "pause" text.
                If LoadDayDrillScheduleAndSetupTimer(Today, True) Then
                    btnPauseOrResumeDrillSchedule.Enabled = True

                    strMsg = "The drill schedule is resumed."
                    logControllerMessageAndAddToStatusBox(strMsg)

                    'Show resume schedule balloon tip.
                    iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Info
                    iBellControllerIcon.BalloonTipTitle = "iBell Infomation"
                    iBellControllerIcon.BalloonTipText = strMsg
                    iBellControllerIcon.ShowBalloonTip(4000)

                Else
                    logControllerMessageAndAddToStatusBox("The drill schedule is resumed. No more alarm drill today.")
                    btnPauseOrResumeDrillSchedule.Enabled = False
                End If

                btnPauseOrResumeDrillSchedule.Text = "Pause Drill Schedule"
                blnDrillScheduleIsPaused = False
            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox(" btnPauseOrResumeTimetable_Click() Exception: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    '''  Exitting the program
    ''' </summary>
    Private Sub btnExitController_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExitController.Click
        Try
            If MessageBox.Show("Exiting the Controller application will stop the iBell system from working." & vbNewLine & "Are you sure you want to proceed?", _
                               "Exit iBell Controller Plus", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.Yes Then

                'Verify the login before closing the application.
                objLogin = New fclsLoginControllerPlus(True, True)

                Dim dReturn As Integer = objLogin.ShowDialog()

                ' Login returns No when the user may not exit, and Cancel when it is cancelled.
                ' Both leave the controller running.
                If dReturn = DialogResult.No Then
                    objLog.ModelessDisplayAndLog("You do not have permission to exit the iBell Controller Plus program.", "Controller Plus Log")
                    Exit Sub
                End If

                If dReturn = DialogResult.Cancel Then
                    Exit Sub

                End If

                If dReturn = DialogResult.OK Then
                    ' Stops timers and audio and switches the relay off before the tray icon goes,
                    ' so the bell is not left ringing.
                    StopAllTimersAndAudioPlayersForCloseController()
                    TurnOffBellDevice()
                    ' Removes the tray icon before the form closes so it does not stay behind in
                    ' the tray.
                    iBellControllerIcon.Dispose()

                    'If Mobile Alarm server is running, then shutdown the server.
                    If blnIsMobileAlarmSet = True And blnIsMobileAlarmServerStarted = True Then
                        If Not bgwWorkerOnServer Is Nothing Then
                            bgwWorkerOnServer.CancelAsync()
                            objLog.ModelessDisplayAndLog(strcstStopServerNote, "Controller Plus Log")
                            objLog.TraceLog(strcstStopServerNote, "Alarm Log")
                        End If
                    End If

                End If

                ' Runs for any login result that is not No or Cancel, and not only for OK.
                objLog.ModelessDisplayAndLog("iBell Controller Plus is exited by Administrator.", "Controller Plus Log")
                objLog.TraceLog("------ End of iBell Controller Plus ------ ", "Controller Plus Log")
                objLog.TraceLog("iBell Controller Plus is exited by Administrator.", "Alarm Log")

                'Stop the server every time the Controller application is closing.
                StopAllTimersAndAudioPlayersForCloseController()
                bgwWorkerOnServer.CancelAsync()
                objLog.TraceLog(strcstStopServerNote, "Controller Plus Log")
                objLog.TraceLog(strcstStopServerNote, "Alarm Log")
                blnIsMobileAlarmServerStarted = False

                ' Set before Close so it is already true when the closing events run.
                blnControllerIsClosing = True
                Me.Close()

            Else
                ' Call the focus method to prevent the program from entering dead loop (e.g. re-trigger this click event method again). 
                ' Otherwise, if the buttonExit_Click is triggered twice, the Form_Closing() method will have two Application.Exit() methods; this will cause dead loop.
                btnHide.Focus()
            End If

        Catch ex As Exception
            objLog.ModelessDisplayAndLog("btnExitController_Click() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub


    ''' <summary>
    '''   The method to set up the time interval for the MidnightOperationTimer.
    ''' </summary>
    Private Sub SetupIntervalForMidnightOperationTimer()
        Try
            ' The time string is appended straight after the date with no separator, so it must
            ' bring its own leading space. If it can't be parsed, the catch below logs it and the
            ' timer is left as it was.
            Dim midNightTimeValue As Date = CDate(Today & strMidnightAutoLoadingTime)

            Dim tsInterval As TimeSpan = midNightTimeValue.Subtract(Now)
            Dim lngIntervalInSeconds As Long

            ' Only the hour, minute and second parts are used and the Days part is dropped, so
            ' this holds only for targets less than 24 hours ahead. A partial second rounds up:
            ' 13:58:59.5 ahead gives 50339 + 1 = 50340 s.
            lngIntervalInSeconds = tsInterval.Hours * 3600 + tsInterval.Minutes * 60 + tsInterval.Seconds
            If tsInterval.Milliseconds > 0 Then lngIntervalInSeconds += 1

            ' A target one second away or less, or already past, is not scheduled. If tomorrow's
            ' settings are still not loaded, the timer fires after 10 ms so loading runs at once.
            If lngIntervalInSeconds > 1 Then
                MidnightOperationTimer.Stop()
                MidnightOperationTimer.Interval = lngIntervalInSeconds * 1000
                MidnightOperationTimer.Start()
                logControllerMessageAndAddToStatusBox("Tomorrow's data loading time is set up.")

            ElseIf blnTomorrowSettingsIsLoaded = False Then
                MidnightOperationTimer.Stop()
                MidnightOperationTimer.Interval = 10
                MidnightOperationTimer.Start()
            End If


        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("SetupIntervalForMidnightOperationTimer() Exception: " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    '''   The method to load Day Bell Timetable and setup Bell Timer (scheduling timer).
    ''' </summary>
    Private Function SetupBellTimetableAndTimer(ByVal dtDate As DateTime) As Boolean
        Dim blnTimerIsSetup As Boolean = False

        Try
            If LoadDayBellTimetable(dtDate) Then
                ' An adopted timetable means today's schedule is already in place, so the timer is
                ' left running as it is.
                If objBellSettings.BellAdopted = True Then Return True  'Return the boolean value and end this function.

                If objBellSettings.NumOfBells > 0 Then
                    SetBellTimerForFirstBell(dtDate)

                Else
                    ' A loaded day with no bells stops the timer but still counts as set up.
                    BellSchedulingTimer.Stop()
                    logControllerMessageAndAddToStatusBox("No class bell settings on " & dtDate.ToString("d"))
                    'update the Listbox on the form and log the message to log files.
                End If

                blnTimerIsSetup = True
            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("SetupBellTimetableAndTimer() Exception: " & ex.Message)
        End Try

        Return blnTimerIsSetup
    End Function


    ''' <summary>
    '''   The function is to load Day Bell Timerable to objBellSettings from database and check the adopted status of the timetable.
    ''' </summary>
    Private Function LoadDayBellTimetable(ByVal dtDate As DateTime) As Boolean
        ' Static flag, kept across calls: the first load in this process always takes the row,
        ' even if it is already marked adopted, so a restart on the same day still gets today's
        ' timetable. Every later call returns early when the row is already adopted.
        Static s_blnIsToday As Boolean = True

        Dim blnBellIsLoaded As Boolean = False
        Dim strGetRecordSqlStatement As String = ""
        Dim dbCommand As OleDbCommand
        Dim dbConnection As OleDbConnection
        Dim intBellYearDay As Integer
        Dim intYear As Integer
        Dim SQLparam02 As OleDbParameter
        Dim SQLparam03 As OleDbParameter

        Try
            Dim dbReader As OleDbDataReader
            Dim strBellSettings As String
            Dim strUpdateSqlStatement As String = ""
            Dim strDefaultDayNameForDatabase As String = ""

            dbConnection = New OleDbConnection(strDbConnectionString)
            dbCommand = New OleDbCommand
            dbCommand.Connection = dbConnection

            strDefaultDayNameForDatabase = ""
            intBellYearDay = dtDate.DayOfYear
            intYear = dtDate.Year

            ' Even and odd years read and update separate tables, so each year's day-of-year rows
            ' stay apart.
            If intYear Mod 2 = 0 Then
                strGetRecordSqlStatement = "EXECUTE spGetRowInSpecificDayEven"
                strUpdateSqlStatement = "EXECUTE spUpdateSettingsAdoptedInSpecificDayEven"
                strDefaultDayNameForDatabase = "SpecificDayEven"

            Else
                strGetRecordSqlStatement = "EXECUTE spGetRowInSpecificDayOdd"
                strUpdateSqlStatement = "EXECUTE spUpdateSettingsAdoptedInSpecificDayOdd"
                strDefaultDayNameForDatabase = "SpecificDayOdd"

            End If

            dbCommand.CommandText = strGetRecordSqlStatement

            ' OLE DB passes parameters by position, not by name, so the order they are added must
            ' match the order of the stored procedure's parameters.
            Dim SQLparam01 As New OleDbParameter
            With SQLparam01
                .ParameterName = "inDayNo"
                .OleDbType = OleDbType.Integer
                .Size = 20
                .Value = intBellYearDay
            End With
            dbCommand.Parameters.Add(SQLparam01)

            SQLparam02 = New OleDbParameter
            With SQLparam02
                .ParameterName = "inYearNo"
                .OleDbType = OleDbType.Integer
                .Size = 20
                .Value = intYear
            End With
            dbCommand.Parameters.Add(SQLparam02)

            'Retrieve the settings for the specific day.
            Try
                dbConnection.Open()
                blnDatabaseIsAccessible = True

                dbReader = dbCommand.ExecuteReader

                If dbReader.HasRows = True And Not dbReader.FieldCount <= 0 Then
                    '1. Has rows and fields
                    dbReader.Read()

                    If s_blnIsToday Then
                        s_blnIsToday = False
                        logControllerMessageAndAddToStatusBox("Loading bell timetable on " & dtDate.ToShortDateString)
                    Else
                        'Check if the day bell timetable is not adopted.
                        If CBool(dbReader("Settings_Adopted")) Then
                            objBellSettings.BellAdopted = True
                            dbReader.Close()
                            dbConnection.Close()
                            Return True  'Return the boolean value and end this function.
                        End If
                    End If

                    objBellSettings.BellAdopted = False
                    objBellSettings.DayNo = dbReader("Day_No")
                    strBellSettings = dbReader("Bell_Settings")
                    dbReader.Close()

                    dbConnection.Close()

                    If String.IsNullOrEmpty(strBellSettings) = True Then
                        objBellSettings.BellString = ""
                        logControllerMessageAndAddToStatusBox("The bell timetable on " & dtDate.ToShortDateString & " was not set.")
                        'update the Listbox on the form and log the message to log files.

                    Else
                        objBellSettings.BellString = strBellSettings
                        logControllerMessageAndAddToStatusBox("The bell timetable on " & dtDate.ToShortDateString & " was loaded.")
                        'update the Listbox on the form and log the message to log files.
                    End If

                    blnBellIsLoaded = True

                ElseIf dbReader.HasRows = False And Not dbReader.FieldCount <= 0 Then
                    'If rows are not found
                    '2. Has not rows but fields
                    logControllerMessageAndAddToStatusBox("* The bell timetable on " & dtDate.ToShortDateString & " was not found.")
                    'update the Listbox on the form and log the message to log files.
                    dbConnection.Close()


                ElseIf dbReader.HasRows = False And dbReader.FieldCount < 1 Then
                    '3. Has no rows and no fields
                    logControllerMessageAndAddToStatusBox("* Error: no data was found in database table: " & strDefaultDayNameForDatabase)
                    'update the Listbox on the form and log the message to log files.
                    dbConnection.Close()

                Else
                    dbConnection.Close()
                End If


            Catch ex03 As Exception
                dbConnection.Close()
                blnDatabaseIsAccessible = False
                objLog.ModelessDisplayAndLog("LoadDayBellTimetable() Exception on opening " & strDefaultDayNameForDatabase & " datatable: " & ex03.Message, "Controller Plus Log")
                Return False 'end this function at here
            End Try


            'change adopted = true in the database after retrieving the data.
            If Not blnBellIsLoaded Then Return False 'no row for the day
            dbCommand = New OleDbCommand
            dbCommand.Connection = dbConnection

            'Prepare the parameter query to avoid apostroph problem in the Text.
            'get the updatesqlstatement from above.
            dbCommand.CommandText = strUpdateSqlStatement

            'Create parameters for specific day settings.
            SQLparam01 = New OleDbParameter
            With SQLparam01
                .ParameterName = "inDayNo"
                .OleDbType = OleDbType.Integer
                .Size = 20
                .Value = objBellSettings.DayNo
            End With
            dbCommand.Parameters.Add(SQLparam01)

            SQLparam02 = New OleDbParameter
            With SQLparam02
                .ParameterName = "inSettingsAdopted"
                .OleDbType = OleDbType.Boolean
                .Size = 20
                .Value = True
            End With
            dbCommand.Parameters.Add(SQLparam02)

            SQLparam03 = New OleDbParameter
            With SQLparam03
                .ParameterName = "inUpdateDate"
                .OleDbType = OleDbType.Date
                .Size = 20
                .Value = Today.Date  'Update today's date.
            End With
            dbCommand.Parameters.Add(SQLparam03)


            Try
                'Update the Settings_Adopted status in the database.
                dbConnection.Open()
                dbCommand.ExecuteNonQuery()
                dbConnection.Close()

            Catch ex As Exception
                objLog.ModelessDisplayAndLog("* Error: updating Settings_Adopted failed. Please ensure " & strDefaultDayNameForDatabase & " datatable is closed.", _
                                             "Controller Plus Log")
                objLog.TraceLog("* LoadDayBellTimetable() Exception: when open " & strDefaultDayNameForDatabase & " datatable for updating Settings_Adopted." & ex.Message, _
                                "Controller Plus Log")
                Return False
            End Try

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* LoadDayBellTimetable() Exception: " & ex.Message)
            Return False
        End Try

        Return blnBellIsLoaded
    End Function

    
    ''' <summary>
    '''   The method to set up the time interval for the BellSchedulingTimer with the datetime for the first bell, and start the timer.
    ''' </summary>
    Private Sub SetBellTimerForFirstBell(ByVal dtDate As DateTime)
        Try
            BellSchedulingTimer.Stop()
            Dim lngIntervalInMilliSeconds As Long = GetFirstIntervalForBellSchedulingTimer(dtDate)

            ' Zero or negative means no bell to schedule, or a clash with a drill that has already
            ' paused the timetable.
            If lngIntervalInMilliSeconds > 0 Then
                'We must check if the Bell is paused or during the ring at the momtn, before start the timer.
                'In this case, a user can change the time in the window time or BIOS to reset the computer time to bypass the continous running of the bell, before we add elapsed time check function in this method, and the other methods (e.g. LoadDayBellSchedulize();)
                If blnBellTimetableIsPaused = True Or blnAlarmIsRunning = True Or blnDrillIsRunning = True Then Exit Sub
                BellSchedulingTimer.Interval = lngIntervalInMilliSeconds
                BellSchedulingTimer.Start()
            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox(" SetBellTimerForFirstBell() Exception: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    '''   The method to retrieve the first intver for the BellSchedulingTimer with the datetime for the first bell.
    ''' </summary>
    Private Function GetFirstIntervalForBellSchedulingTimer(ByVal dtDate As DateTime) As Long
        Dim dtDate1 As DateTime
        Dim lngIntervalInSeconds As Long = -2

        Dim blnBellTimeIsBeforeSystemTime As Boolean = True

        Try
            ' Resetting the index makes NextBell start again from the first bell of the day.
            If objBellSettings.NumOfBells >= 0 Then
                objBellSettings.ResetIndex()
            Else
                Return 0
            End If

            ' Walks the bells in timetable order, skipping past ones, until it finds one still
            ' ahead or runs out.
            Do While blnBellTimeIsBeforeSystemTime
                Dim bs As BellStartAndDuration = objBellSettings.NextBell
                If bs IsNot Nothing Then
                    dtDate1 = Convert.ToDateTime(dtDate & " " & bs.StartTime)
                    ' A bell at the same moment as a drill pauses the timetable by clicking its
                    ' button. The -2 return keeps the caller's "> 0" check from starting the
                    ' timer.
                    If ClassBellTimeHitsDrillTime(dtDate1) = True AndAlso btnPauseOrResumeTimetable.Text = "Pause Bell Timetable" Then
                        btnPauseOrResumeTimetable.PerformClick()
                        Return -2
                    End If

                    Dim tsInterval As TimeSpan = dtDate1.Subtract(Now)
                    lngIntervalInSeconds = tsInterval.Hours * 3600 + tsInterval.Minutes * 60 + tsInterval.Seconds
                    If tsInterval.Milliseconds > 0 Then lngIntervalInSeconds += 1

                    If lngIntervalInSeconds > 0 Then
                        lngBellRingMilliSeconds = bs.BellDuration * 1000
                        blnBellTimeIsBeforeSystemTime = False

                    ElseIf lngIntervalInSeconds >= -2 Then
                        lngIntervalInSeconds = 1
                        lngBellRingMilliSeconds = bs.BellDuration * 1000
                        blnBellTimeIsBeforeSystemTime = False
                    End If

                Else
                    ' -1 means no more bells today. The caller gets -1000 and leaves the timer
                    ' stopped.
                    lngIntervalInSeconds = -1
                    lngBellRingMilliSeconds = -1
                    blnBellTimeIsBeforeSystemTime = False

                End If
            Loop

            Dim strNextBellTimeMessageForListBox As String = ""

            If lngIntervalInSeconds > 0 Then
                strNextBellTimeMessageForListBox = "Next bell time: " & dtDate1.ToLongTimeString() & " " & dtDate.ToString("d")
            Else
                strNextBellTimeMessageForListBox = "No more bells on " & dtDate.ToString("d")
            End If


            lstboxStatus.Items.Add(strNextBellTimeMessageForListBox)
            lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
            CheckAndReduceStatusListboxSize()


        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("GetFirstIntervalForBellSchedulingTimer() Exception: " & ex.Message)
            Return 0
        End Try

        ' Converts to milliseconds. The negative codes -1 and -2 become -1000 and -2000, and the
        ' caller treats both as "do not start".
        Return lngIntervalInSeconds * 1000
    End Function


    ''' <summary>
    '''   The method to check whether the given class bell time coincides with a scheduled drill time.
    ''' </summary>
    Private Function ClassBellTimeHitsDrillTime(ByVal dtBellTime As DateTime) As Boolean
        Try
            ' Drill times are checked only while the drill schedule is running and some drills are
            ' still to come.
            If btnPauseOrResumeDrillSchedule.Text = "Pause Drill Schedule" Then
                If objDayDrillSettings.DrillNum > 0 AndAlso objDayDrillSettings.AllDone = False Then
                    Dim lst As List(Of DrillTypeNameTime) = objDayDrillSettings.GetDrillList
                    For Each dn As DrillTypeNameTime In lst
                        ' Drill times hold only the time of day, so the bell's time of day is compared,
                        ' and a drill only blocks a bell set to the same second.
                        If dtBellTime.TimeOfDay = dn.Time.TimeOfDay Then Return True
                    Next
                End If
            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* ClassBellTimeHitsDrillTime() Exception: " & ex.Message)
            Return False
        End Try
        Return False
    End Function


    ''' <summary>
    '''   The method to calculate the interval for BellSchedulingTimer with the datetime for the upcoming bell.
    ''' </summary>
    Private Function GetNextIntervalForBellSchedulingTimer() As Long
        Dim dtDate As DateTime
        Dim lngIntervalInSeconds As Long = -1
        Try
            Dim blnBellTimeIsBeforeSystemTime As Boolean = True

            ' Unlike the first-bell search, there is no 2 s grace here. Any bell not strictly
            ' ahead is skipped.
            Do While blnBellTimeIsBeforeSystemTime
                Dim bs As BellStartAndDuration = objBellSettings.NextBell
                If bs IsNot Nothing Then
                    dtDate = Convert.ToDateTime(Today & " " & bs.StartTime)
                    If ClassBellTimeHitsDrillTime(dtDate) = True AndAlso btnPauseOrResumeTimetable.Text = "Pause Bell Timetable" Then
                        btnPauseOrResumeTimetable.PerformClick()
                        Return -2 '-2 to make sure it will return not equal to 0
                    End If

                    Dim tsInterval As TimeSpan = dtDate.Subtract(Date.Now)
                    lngIntervalInSeconds = tsInterval.Hours * 3600 + tsInterval.Minutes * 60 + tsInterval.Seconds
                    If tsInterval.Milliseconds > 0 Then lngIntervalInSeconds += 1

                    If lngIntervalInSeconds > 0 Then
                        lngBellRingMilliSeconds = bs.BellDuration * 1000
                        blnBellTimeIsBeforeSystemTime = False
                        lstboxStatus.Items.Add("Next bell time: " & bs.StartTime.ToLongTimeString)
                    End If

                Else
                    lngIntervalInSeconds = -1
                    lngBellRingMilliSeconds = -1
                    lstboxStatus.Items.Add("No more bells in the timetable.")
                    blnBellTimeIsBeforeSystemTime = False


                End If

                ' A separator is added on every pass, including passes that skip a past bell.
                lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
                CheckAndReduceStatusListboxSize()
            Loop

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox(" GetNextIntervalForBellSchedulingTimer() Exception: " & ex.Message)
            Return 0
        End Try

        'Make sure that the bell will start being rung one second after the scheduling timer raised a Tick event to call this function.
        Return lngIntervalInSeconds * 1000
    End Function

    
    ''' <summary>
    '''   The timer is to handle the turn off of the bell device for 'Relay + Audio' and 'Audio' bell types 
    '''   and the stopping of rington of audio bell for 'Audio' bell type. 
    '''   The stopping of bell for 'Relay' bell type and the stopping of rington of audio bell for 'Relay + Audio' bell type
    '''   is handled by AxWindowsMediaPlayer_PlayStateChange event method.
    ''' </summary>
    Private Sub BellRingDurationTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BellRingDurationTimer.Tick
        Try
            ' Stopped first so each ring duration fires only once.
            BellRingDurationTimer.Stop()

            If intBellDeviceType <> 1 And Not (blnBellTimetableIsPaused Or blnAlarmIsRunning Or blnDrillIsRunning Or blnAllClearIsRunning) Then
                'Since the value of objWindowsMediaPlayer.Settings.getMode("loop") = True when the Bell is paused,
                'the code flow for stopping the ring in the private method of objWindowsMediaPlayer_PlayStateChange(
                'will not work for intBellDeviceType <> 1. As such, I must add the code to stop the ring here for 
                'intBellDeviceType = 2 or 3.

                'The code is added here for stopping rington from audio only in iBell Controller Plus' form. When it is called for form in Plus Lib, ensure there is no ringing from the audio file.
                'Need to consider the scenarios:
                    '1.always start ring.
                    '2.interrupted by drill or alarm.
                    '3.resume by drill schedule or alarm schedule.
                AxWindowsMediaPlayer.Ctlcontrols.stop()
                AxWindowsMediaPlayer.close()
                lstboxStatus.Items.Add("Bell rington stopped.") 
                lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
                CheckAndReduceStatusListboxSize()

                ' Relay plus audio: the relay is switched off here as well as the audio.
                If intBellDeviceType = 3 Then
                    TurnOffBellDevice()  'Turn off the bell relay.
                    Exit Sub
                End If

            Else
                'Stop all ringing.
                TurnOffBellDevice()

            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("BellRingDurationTimer_Tick() Exception: " & ex.Message)
        End Try

    End Sub



    ''' <summary>
    '''    Restore the form from the system tray.
    ''' </summary>
    Private Sub fenlaLioIcon_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles iBellControllerIcon.MouseDoubleClick
        Try
            Me.Show()
            'Restore the window to its normal state.
            Me.WindowState = FormWindowState.Normal
            'Keep the iBell Controller Plus icon visible.
            iBellControllerIcon.Visible = True
            'Immediately set the cursor in the Hide button to avoid clicking exit button by accident.
            btnHide.Focus()


        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("BellControllerIcon_MouseDoubleClick() Exception: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    '''   Coding to override CreateParams to disable the close button of the form.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim CP As CreateParams = MyBase.CreateParams
            ' OR keeps the base window class styles and only adds this one bit.
            CP.ClassStyle = CP.ClassStyle Or &H200
            Return CP
        End Get
    End Property


    ''' <summary>
    '''   The method to verify Database connection, BellDevice status, Audio file accessibility for the Baloontip.
    ''' </summary>
    Private Sub DatabaseCheckingTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DatabaseCheckingTimer.Tick
        Try
            ' Stop and restart so the new interval applies and a slow check cannot overlap the
            ' next tick.
            DatabaseCheckingTimer.Stop()

            If CheckDatabaseConnection() Then
                ' Polls every 50 s while the database is reachable, and every 5 s while it isn't.
                DatabaseCheckingTimer.Interval = 50000
            Else
                DatabaseCheckingTimer.Interval = 5000
            End If

            ' The return value is only whether the audio file is reachable, whatever the device
            ' type. A relay-only system with no audio file therefore keeps polling every 5 s.
            If Not CheckBellAndDatabaseAndShowStatusInBaloontip() Then
                DatabaseCheckingTimer.Interval = 5000
            End If

            DatabaseCheckingTimer.Start()

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("DatabaseCheckingTimer_Tick() Exception: " & ex.Message)

        End Try
    End Sub

#End Region



#Region "Bell Device and Drill Schedule Public Methods:"

    ''' <summary>
    '''   The method  to verify Bell Device status, Audio file accessibility and Database connection status for the Baloontip.
    ''' </summary>
    Private Function CheckBellAndDatabaseAndShowStatusInBaloontip() As Boolean
        blnRingtonAudioIsAccessible = CheckRingtonAudioFile()
        ' Static, kept across ticks. The "operational" balloon is shown only on the change from a
        ' failed state, while failure balloons are shown on every check.
        Static s_blnPreviousStatus As Boolean = False

        Select Case intBellDeviceType
            Case 1
                If blnRelayIsConnected Then
                    If blnDatabaseIsAccessible Then
                        If Not s_blnPreviousStatus Then
                            ShowStatusInBalloontip(False, "iBell Controller Plus is operational")
                            s_blnPreviousStatus = True
                        End If
                    Else
                        s_blnPreviousStatus = False
                        ShowStatusInBalloontip(True, "iBell database is not accessible")
                    End If
                Else
                    s_blnPreviousStatus = False
                    ShowStatusInBalloontip(True, "iBell Controller Plus is not operational")
                End If


            Case 2
                If CheckRingtonAudioFile() Then
                    If blnDatabaseIsAccessible Then
                        If Not s_blnPreviousStatus Then
                            s_blnPreviousStatus = True
                            ShowStatusInBalloontip(False, "iBell Controller Plus is operational")
                        End If
                    Else
                        s_blnPreviousStatus = False
                        ShowStatusInBalloontip(True, "iBell database is not accessible")
                    End If
                Else
                    s_blnPreviousStatus = False
                    ShowStatusInBalloontip(True, "iBell Controller Plus is not operational")
                End If

            Case 3
                If blnRingtonAudioIsAccessible And blnRelayIsConnected Then
                    If blnDatabaseIsAccessible Then
                        If Not s_blnPreviousStatus Then
                            s_blnPreviousStatus = True
                            ShowStatusInBalloontip(False, "iBell Controller Plus is operational")
                        End If

                    Else
                        s_blnPreviousStatus = False
                        ShowStatusInBalloontip(True, "iBell database is not accessible")
                    End If

                ElseIf Not blnRingtonAudioIsAccessible And Not blnRelayIsConnected Then
                    s_blnPreviousStatus = False
                    ShowStatusInBalloontip(True, "iBell Controller Plus is not operational")

                ElseIf Not blnRingtonAudioIsAccessible And blnRelayIsConnected Then
                    s_blnPreviousStatus = False
                    If blnDatabaseIsAccessible Then
                        ShowStatusInBalloontip(True, "Audio bell is not operational")
                    Else
                        ShowStatusInBalloontip(True, "Audio bell is not operational " & vbNewLine & " and Database is not accessible")
                    End If

                Else
                    s_blnPreviousStatus = False
                    If blnDatabaseIsAccessible Then
                        ShowStatusInBalloontip(True, "Electrical bell is not operational")
                    Else
                        ShowStatusInBalloontip(True, "Electrical bell is not operational " & vbNewLine & " and Database is not accessible")
                    End If

                End If

        End Select

        Return blnRingtonAudioIsAccessible
    End Function

#End Region

End Class
