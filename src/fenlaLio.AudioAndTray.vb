' Handles the controller form's audio playback, system readiness checks and tray notifications for
' scheduled bells, alarms and drills. Audio is looked up under the root folder's "Audio Files"
' subfolder. The fixed ringtone and alarm names are tried as .mp3 before .wav. One embedded
' Windows Media Player control is shared by the bell ringtone, alarm audio and the stop routines,
' so loading one sound replaces whatever was loaded before. Readiness results are kept in
' form-level flags such as blnAlarmAudioIsAccessible and blnRelayIsConnected, and changes are
' reported through tray balloon tips, the status list box and the trace logs. Closing is gated:
' the Closing handler cancels unless the exit flag or the early-termination flag set by
' TerminateBeforeOpen is already true.
Imports AxWMPLib
Imports System.ComponentModel
Imports System.IO

Partial Public Class fenlaLio
    Inherits System.Windows.Forms.Form

    Private str_drameLioRoot As String


    Friend WithEvents drameLioControllerIcon As System.Windows.Forms.NotifyIcon

#Region "Login to Controller, Set license statement"
    ''' <summary>
    ''' Shows the license holder in the header, using 10-point bold in the label's original font
    ''' family. A statement shorter than DBT_CONFIGCHANGECANCELED is appended to "Licensed to: " on
    ''' one label. A longer one leaves that label with only the prefix, moves it to a fixed position
    ''' and puts the full text in the visible school-name label.
    ''' </summary>
    Private Sub SetLicenseStatementInForm(ByVal strStatement As String)
        If String.IsNullOrEmpty(strStatement) Then
            TerminateBeforeOpen("License Statement is invalid. The application is closing.")
        End If

        ' The original font is kept in fntLicenseStatement before replacing it, so both labels can
        ' reuse its family name.
        fntLicenseStatement = lblLicenseStatement.Font
        lblLicenseStatement.Font = New Font(fntLicenseStatement.Name, 10, FontStyle.Bold)
        lblLicenseStatement.Text = "Licensed to: "

        If strStatement.Length < DBT_CONFIGCHANGECANCELED Then
            lblLicenseStatement.Text &= strStatement
            lblSchoolName.Visible = False
        Else
            lblLicenseStatement.Location = New Point(404, 15)
            lblSchoolName.Visible = True
            lblSchoolName.Font = New Font(fntLicenseStatement.Name, 10, FontStyle.Bold)
            lblSchoolName.Text = strStatement
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the login dialog closes with OK; Cancel or any other dialog result
    ''' gives False.
    ''' </summary>
    Private Function VerifyUser() As Boolean
        Dim blnIsVerified As Boolean = False

        If objLogin.ShowDialog() = DialogResult.OK Then
            blnIsVerified = True
        End If

        Return blnIsVerified
    End Function
#End Region

    ''' <summary>
    ''' Keeps the mobile alarm server in step with the setting. blnIsMobileAlarmServerStarted guards
    ''' both directions, so repeated calls with the same value only refresh the note text. For
    ''' example, two calls with True start the background worker once; a second RunWorkerAsync on a
    ''' busy worker would throw InvalidOperationException, which would land in the Catch below.
    ''' </summary>
    Private Sub ProcessMobileAlarmSetting(ByVal blnIsMobileAlarmSet As Boolean)
        Try
            If blnIsMobileAlarmSet Then
                txtboxMobileAlarmNote.Text = "Yes"

                If blnIsMobileAlarmServerStarted = False Then
                    logControllerMessageAndAddToStatusBox(">> Mobile Alarm Control was set and the server is starting.")
                    objLog.TraceLog(">> Mobile Alarm Control was set and the server is starting.", "Alarm Log")
                    bgwWorkerOnServer.RunWorkerAsync()
                    blnIsMobileAlarmServerStarted = True
                End If
            Else
                txtboxMobileAlarmNote.Text = "No"

                If blnIsMobileAlarmServerStarted = True Then
                    ' CancelAsync only posts a cancellation request, so the started flag is reset
                    ' immediately without waiting for the worker to finish.
                    CloseClientSocketsAndClearAllDictionaries()
                    bgwWorkerOnServer.CancelAsync()
                    blnIsMobileAlarmServerStarted = False
                    logControllerMessageAndAddToStatusBox(">> Mobile Alarm Control was unset and the server is stopped.")
                    objLog.TraceLog(">> Mobile Alarm Control was unset and the server is stopped.", "Alarm Log")
                End If
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("ProcessMobileAlarmSetting() Exception: " & ex.Message)
            objLog.TraceLog("ProcessMobileAlarmSetting() Exception: " & ex.Message, "Alarm Log")
        End Try
    End Sub

#Region "Configure and Schedule Alarm and Drill"
    ''' <summary>
    ''' Sets up alarm options, then loads today's drill schedule and its timer. A False result is
    ''' reported as no drills remaining today. Exceptions go only to the trace log, not to the
    ''' status box.
    ''' </summary>
    Private Sub ConfigureAlarmAndDrill()
        Try
            InitialiseAlarmOptions()

            Dim blnScheduleSetupResult As Boolean = LoadDayDrillScheduleAndSetupTimer(Today, False)
            If blnScheduleSetupResult = False Then
                logControllerMessageAndAddToStatusBox("No more alarm drills today.")
            End If

        Catch ex As Exception
            objLog.TraceLog("ConfigureAlarmAndDrill() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub
#End Region

#Region "System Check"
    ''' <summary>
    ''' Reports whether the bell ringtone exists as .mp3 or .wav and updates
    ''' blnRingtonAudioIsAccessible. The Static previous value starts False and persists between
    ''' calls, so DisplayAndLogStatus runs only when availability flips. For example, results False,
    ''' True, True trigger it once, on the second call. On an exception the current field value is
    ''' returned and the remembered value is left unchanged.
    ''' </summary>
    Private Function CheckRingtonAudioFile() As Boolean
        Static blnPreRingtonAudioIsAccessible As Boolean = False

        Try
            Dim strRingtonFileLocationAndName As String = str_iBellRoot & "\Audio Files\BellRingtone"

            If File.Exists(strRingtonFileLocationAndName & ".mp3") Then
                blnRingtonAudioIsAccessible = True
            ElseIf File.Exists(strRingtonFileLocationAndName & ".wav") Then
                blnRingtonAudioIsAccessible = True
            Else
                blnRingtonAudioIsAccessible = False
            End If
        Catch ex As Exception
            objLog.TraceLog("RingtonReady() Exception: " & ex.Message, "Controller Plus Log")
            Return blnRingtonAudioIsAccessible
        End Try

        If blnRingtonAudioIsAccessible <> blnPreRingtonAudioIsAccessible Then
            blnPreRingtonAudioIsAccessible = blnRingtonAudioIsAccessible
            DisplayAndLogStatus()
        End If

        Return blnRingtonAudioIsAccessible
    End Function

    Private Function CheckSystemSettingsAndSetControllerStatus() As Integer

    End Function

    ''' <summary>
    ''' Returns a status code and sets blnAlarmAudioIsAccessible True only when the code is
    ''' gintAudioReady. The flag is cleared first, so an exception part-way through returns the code
    ''' reached so far with the flag still False. A missing folder skips the file checks and returns
    ''' gintNoAudioFolder.
    ''' </summary>
    Private Function CheckAlarmAudioFile() As Integer
        Dim iErrorCode As Integer = gintAudioReady

        blnAlarmAudioIsAccessible = False

        Try
            Dim strAudioFileFolderLocation As String = str_iBellRoot & "\Audio Files"

            ' Verify the Audio Files folder exists
            If Not Directory.Exists(strAudioFileFolderLocation) Then
                iErrorCode = gintNoAudioFolder
            Else
                'Verify the Fire-Alarm audio file exists
                Dim strFireAlarmAudioFileLocationAndBaseName As String = strAudioFileFolderLocation & "\Fire-Alarm"
                If Not File.Exists(strFireAlarmAudioFileLocationAndBaseName & ".mp3") AndAlso Not File.Exists(strFireAlarmAudioFileLocationAndBaseName & ".wav") Then
                    blnAlarmAudioIsAccessible = False
                    iErrorCode = gintNoFireAlarmAudio ' The Fire-Alarm audio file is missing.
                End If

                'Verify the Lockdown-Alarm audio file exists
                Dim strLockdownAlarmAudioFileLocation As String = strAudioFileFolderLocation & "\Lockdown-Alarm"
                If Not File.Exists(strLockdownAlarmAudioFileLocation & ".mp3") AndAlso Not File.Exists(strLockdownAlarmAudioFileLocation & ".wav") Then
                    ' Fire-Alarm is checked first so this branch can merge the results. With both
                    ' files missing, the code is already gintNoFireAlarmAudio, so it becomes
                    ' gintNoFireAndLockdownAudio; with only Lockdown missing, it is still
                    ' gintAudioReady and becomes gintNoLockdownAudio.
                    If iErrorCode <> gintAudioReady Then
                        iErrorCode = gintNoFireAndLockdownAudio ' Both Fire-Alarm and Lockdown-Alarm audio files are missing.
                    Else
                        iErrorCode = gintNoLockdownAudio ' The Lockdown-Alarm audio file is missing.
                    End If
                End If
            End If

        Catch ex As Exception
            objLog.TraceLog("CheckAlarmAudioFile() Exception: " & ex.Message, "Controller Plus Log")
            Return iErrorCode
        End Try

        If iErrorCode = gintAudioReady Then
            blnAlarmAudioIsAccessible = True
        End If

        Return iErrorCode
    End Function
#End Region

#Region "Play Bell Rintone & an Alarm"
    ''' <summary>
    ''' Loads the bell ringtone into the shared player, preferring .mp3 over .wav, and sets loop
    ''' mode so it repeats until stopped. No explicit play call is made; assigning URL is the only
    ''' step that starts the sound. The True result means the player was configured, not that audio
    ''' was heard. A missing file is reported to the status box and both logs, and the method
    ''' returns False.
    ''' </summary>
    Private Function PlayBellRington() As Boolean
        Dim blnIsRingtonePlaying As Boolean = False

        Try
            Dim strRingtonName As String = str_iBellRoot & "\Audio Files\BellRingtone"

            Dim strBellRingtoneName As String = strRingtonName & ".mp3"

            If Not File.Exists(strBellRingtoneName) Then
                strBellRingtoneName = strRingtonName & ".wav"

                If Not File.Exists(strBellRingtoneName) Then
                    Dim strBellRingtoneNotFoundMsg As String = "* Error: The rington file BellRingtone is not found in the folder: " & str_iBellRoot & "\Audio Files"
                    Dim strBellRingtoneInoperationalMsg As String = "* Warning: The bell rington is not operational."

                    logControllerMessageAndAddToStatusBox(strBellRingtoneNotFoundMsg)
                    logControllerMessageAndAddToStatusBox(strBellRingtoneInoperationalMsg)
                    objLog.TraceLog(strBellRingtoneNotFoundMsg & vbCrLf & strBellRingtoneInoperationalMsg, "Controller Plus Log")

                    Return blnIsRingtonePlaying
                End If
            End If

            AxWindowsMediaPlayer.URL = strBellRingtoneName

            ' Ringtone is set to play in a loop.
            AxWindowsMediaPlayer.settings.setMode("loop", True)

            blnIsRingtonePlaying = True
        Catch ex As Exception
            objLog.TraceLog("PlayBellRington() Exception: " & ex.Message, "Controller Plus Log")
            objLog.TraceLog("PlayBellRington() Exception: " & ex.Message, "Alarm Log")
            Return blnIsRingtonePlaying
        End Try

        Return blnIsRingtonePlaying
    End Function

    ''' <summary>
    ''' Plays an alarm's audio file. AudioFileName is appended directly to the folder path, so it
    ''' must include its extension; nothing is tried as .mp3 or .wav. An empty name or a missing
    ''' file returns False with messages logged. Otherwise True is returned once the player is
    ''' configured.
    ''' </summary>
    Private Function StartAudioAlarm(ByVal objAlarmAudio As AlarmAudioSettings) As Boolean
        Dim blnIsAudioRunning As Boolean = False

        Try
            Dim strAlarmAudio As String = objAlarmAudio.AudioFileName
            If String.IsNullOrEmpty(strAlarmAudio) Then
                logControllerMessageAndAddToStatusBox("* Error: the alarm audio name is empty. The alarm is not operational.")
                objLog.TraceLog("* Error: the alarm audio name is empty.", "Alarm Log")
                Return blnIsAudioRunning
            End If

            Dim strAlarmAudioFileLocation As String = str_iBellRoot & "\Audio Files\" & strAlarmAudio

            If Not File.Exists(strAlarmAudioFileLocation) Then
                Dim strAlarmAudioNotFoundMsg As String = "* Error: The alarm audio file " & strAlarmAudio & " is not found in the folder: " & str_iBellRoot & "\Audio Files"
                Dim strAudioAlarmInoperationalMsg As String = "* Warning: The alarm " & objAlarmAudio.Name & " is not operational."
                logControllerMessageAndAddToStatusBox(strAlarmAudioNotFoundMsg)
                logControllerMessageAndAddToStatusBox(strAudioAlarmInoperationalMsg)
                objLog.TraceLog(strAlarmAudioNotFoundMsg & vbCrLf & strAudioAlarmInoperationalMsg, "Alarm Log")
                Return blnIsAudioRunning
            End If

            ' Start a new audio alarm.
            AxWindowsMediaPlayer.URL = strAlarmAudioFileLocation

            ' While blnAlarmIsRunning is True the audio loops until stopped. Otherwise looping is
            ' turned off and playCount limits repeats; for example, LoopNum 3 plays the file three
            ' times and then the player stops.
            If blnAlarmIsRunning = True Then
                AxWindowsMediaPlayer.settings.setMode("loop", True)
            Else
                ' To avoid a delay in playing it another time mode("loop" must be set to false).
                AxWindowsMediaPlayer.settings.setMode("loop", False)

                ' WindowsMediaPlayer plays audio in a loop by configuring playCount. PlayCount defines how many times the song will be played in loop.
                AxWindowsMediaPlayer.settings.playCount = objAlarmAudio.LoopNum
            End If

            blnIsAudioRunning = True
        Catch ex As Exception
            objLog.TraceLog("StartAudioAlarm() Exception: " & ex.Message, "Controller Plus Log")
            objLog.TraceLog("StartAudioAlarm() Exception: " & ex.Message, "Alarm Log")
            Return blnIsAudioRunning
        End Try

        Return blnIsAudioRunning
    End Function

    ''' <summary>
    ''' Stops and releases the current media in the shared player, whichever sound loaded it.
    ''' </summary>
    Private Sub StopAudioAlarm()
        AxWindowsMediaPlayer.Ctlcontrols.stop()
        AxWindowsMediaPlayer.close()
    End Sub
#End Region

    Private Function ValidateTrialSettings() As Boolean
        Dim blnSuccess As Boolean = False

        Try


        Catch ex As Exception
            objLog.TraceLog("ValidateTrialSettings() Exception: " & ex.Message, "Controller Plus Log")
        End Try

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Detects another running copy by counting processes with the same name as this one. The list
    ''' includes the current process, so a count of two or more means another instance exists.
    ''' Matching is by process name only, so a same-named executable from another folder also
    ''' counts. On an exception it returns False, so startup continues.
    ''' </summary>
    Private Function AnInstanceAlreadyRunning() As Boolean
        Dim blnIsRunMoreThanOnce As Boolean = False
        Dim strProcessName As String

        Dim thisProc As Process = Process.GetCurrentProcess
        strProcessName = thisProc.ProcessName

        Try
            Dim procList() As Process = Process.GetProcessesByName(strProcessName)

            If procList.Length < 2 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            objLog.TraceLog("AnInstanceAlreadyRunning() Exception: " & ex.Message, "Controller Plus Log")
            Return blnIsRunMoreThanOnce
        End Try
    End Function

    ''' <summary>
    ''' Aborts startup. It sets blnTerminateBeforeOpen so the Closing handler lets the close
    ''' through, shows and logs the message modelessly, and cancels and disposes the server worker.
    ''' </summary>
    Private Sub TerminateBeforeOpen(ByVal strMessage As String)
        blnTerminateBeforeOpen = True

        objLog.ModelessDisplayAndLog(strMessage, "Controller Plus Log")

        bgwWorkerOnServer.CancelAsync()
        bgwWorkerOnServer.Dispose()

        ' Close is queued through BeginInvoke, so it runs after the current message finishes
        ' rather than inside the caller, such as a load-time check.
        Me.BeginInvoke(New MethodInvoker(AddressOf Me.Close))
    End Sub


#Region "Exit Controller"
    ''' <summary>
    ''' Closes not started by the exit button, such as the title-bar X, are cancelled: a message is
    ''' shown, the window is restored and the tray icon stays visible. On an allowed close, the
    ''' worker is cancelled and disposed, the tray icon is disposed so it does not linger in the
    ''' notification area, and the session end is logged.
    ''' </summary>
    Private Sub fenlaLio_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        Try
            If Not blnControllerIsClosing And Not blnTerminateBeforeOpen Then
                MessageBox.Show("Please select the exit Controller button if you are going to exit the program.")
                e.Cancel = True
                Me.Show()
                Me.WindowState = FormWindowState.Normal
                iBellControllerIcon.Visible = True
            Else
                bgwWorkerOnServer.CancelAsync()
                bgwWorkerOnServer.Dispose()

                iBellControllerIcon.Dispose()

                objLog.TraceLog("------ End of drameLio Scheduler Plus Session ------", "Controller Plus Log")
            End If
        Catch ex As Exception
            objLog.TraceLog("BellController_Closing() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub

    ''' <summary>
    ''' Stops nine timers and the shared player before exit. An exception stops the sequence at that
    ''' point, leaving later timers and the player running; the error is only logged.
    ''' </summary>
    Private Sub StopAllTimersAndAudioPlayersForCloseController()
        Try
            MidnightOperationTimer.Stop()
            CheckUpdateTimer.Stop()
            DatabaseCheckingTimer.Stop()
            ResumeTimetableTimer.Stop()
            BellSchedulingTimer.Stop()
            DrillSchedulingTimer.Stop()
            RelayCheckingTimer.Stop()
            BellRingDurationTimer.Stop()
            PlayRingToneTimer.Stop()

            AxWindowsMediaPlayer.Ctlcontrols.stop()
            AxWindowsMediaPlayer.close()
        Catch ex As Exception
            objLog.TraceLog("StopAllTimersAndAudioPlayersForCloseController() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub

    ''' <summary>
    ''' Fires on every player state change, including bell ringtones, but acts only while a drill is
    ''' running. On state 1 (stopped) with a current drill index and device type 2, it logs the end
    ''' or start time for the two All Clear variants, then a separator, and trims the list. If
    ''' CurrentDrill is Nothing the name is Nothing, so only the separator is added. Any stop during
    ''' a drill clears blnAllClearIsRunning.
    ''' </summary>
    Public Sub AxWindowsMediaPlayer_PlayStateChange(ByVal sender As Object, ByVal e As _WMPOCXEvents_PlayStateChangeEvent) Handles AxWindowsMediaPlayer.PlayStateChange
        Try
            If blnDrillIsRunning = False Then Exit Sub

            Dim strCurrentDrill As String = objDayDrillSettings.CurrentDrill?.Name

            ' e.newState:  1 - Stopped,  2 - Paused,  3 - Playing
            If e.newState = 1 Then           ' Stop playing

                If objDayDrillSettings.CurrentIndex >= 0 AndAlso (blnDrillIsRunning And intAlarmDeviceType = 2) Then

                    If strCurrentDrill = "All Clear (no signal)" Then
                        lstboxStatus.Items.Add("The drill end time: " & objDayDrillSettings.CurrentDrill.Time)
                    ElseIf strCurrentDrill = "All Clear" Then
                        lstboxStatus.Items.Add(strCurrentDrill & " start time: " & objDayDrillSettings.CurrentDrill.Time)
                    End If

                    lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
                    CheckAndReduceStatusListboxSize()
                End If

                If blnAllClearIsRunning = True Then
                    blnAllClearIsRunning = False
                End If
            End If

        Catch ex As Exception
            objLog.TraceLog("AxWindowsMediaPlayer_PlayStateChange() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Stops seven timers and the player when an alarm is cleared. Unlike the exit routine, it also
    ''' stops ResumeDrillScheduleTimer and leaves the midnight, database-checking and relay-checking
    ''' timers running.
    ''' </summary>
    Private Sub Stop7TimersAndAudioPlayersForClearAlarm()
        Try
            CheckUpdateTimer.Stop()
            ResumeTimetableTimer.Stop()
            ResumeDrillScheduleTimer.Stop()
            BellSchedulingTimer.Stop()
            DrillSchedulingTimer.Stop()
            BellRingDurationTimer.Stop()
            PlayRingToneTimer.Stop()

            AxWindowsMediaPlayer.Ctlcontrols.stop()
            AxWindowsMediaPlayer.close()
        Catch ex As Exception
            objLog.TraceLog("Stop7TimersAndAudioPlayersForClearAlarm() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub

    ''' <summary>
    ''' Shows a one-off tray balloon: warnings with a 9000 ms timeout, information with 4000 ms.
    ''' </summary>
    Private Sub ShowStatusInBalloontip(ByVal blnWarming As Boolean, ByVal strMessage As String)
        Try
            If blnWarming = True Then
                iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Warning
                iBellControllerIcon.BalloonTipTitle = "drameLio Controller Plus Warning"
                iBellControllerIcon.BalloonTipText = strMessage
                iBellControllerIcon.ShowBalloonTip(9000)
            Else
                iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Info
                iBellControllerIcon.BalloonTipTitle = "drameLio Controller Plus Info"
                iBellControllerIcon.BalloonTipText = strMessage
                iBellControllerIcon.ShowBalloonTip(4000)
            End If
        Catch ex As Exception
            objLog.TraceLog("ShowBalloontip() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub

    ''' <summary>
    ''' Updates relay and database status on the tray icon. blnRelayIsConnected changes only on a
    ''' transition, and a reconnect re-enables the ring button. In the healthy case the info balloon
    ''' appears only on the first call or after a change; in any unhealthy case the warning balloon
    ''' is shown on every call. For example, unplugging the relay while the database is fine marks a
    ''' change, shows "USB relay is not connected." and calls DisplayAndLogStatus. Later identical
    ''' calls repeat the balloon but skip DisplayAndLogStatus.
    ''' </summary>
    Private Sub IndicateStatusByBalloontip(ByVal blnRelayPluggedIn As Boolean)
        Dim blnStatusChanged As Boolean = False
        Dim blnDriveIsChanged As Boolean = False

        ' Remembers the database state from the previous call. Because it starts True, a database
        ' that is inaccessible on the first call already counts as a change.
        Static blnPreviousDatabaseStatus As Boolean = True

        Try
            iBellControllerIcon.Visible = True

            If blnRelayPluggedIn Then
                If Not blnRelayIsConnected Then
                    blnRelayIsConnected = True
                    blnStatusChanged = True

                    btnRingOrStopBell.Enabled = True
                End If
            Else
                If blnRelayIsConnected Then
                    blnRelayIsConnected = False
                    blnStatusChanged = True
                End If
            End If

            If blnPreviousDatabaseStatus <> blnDatabaseIsAccessible Then
                blnStatusChanged = True
                blnPreviousDatabaseStatus = blnDatabaseIsAccessible
            End If

            ' Forces the healthy-state balloon to show once even when nothing has changed yet.
            Static blnFirstDisplay As Boolean = True

            If blnRelayPluggedIn And blnDatabaseIsAccessible Then
                iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Info

                If blnBellTimetableIsPaused Then
                    iBellControllerIcon.BalloonTipTitle = "drameLio Notification:"
                    iBellControllerIcon.BalloonTipText = "* Bell Timetable is paused." & vbCrLf & "* drameLio Controller Plus is stand-by."
                Else
                    iBellControllerIcon.BalloonTipTitle = "drameLio Controller Plus Info"
                    iBellControllerIcon.BalloonTipText = "drameLio Controller Plus is operational."
                End If

                If blnStatusChanged Or blnStatusChanged Or blnFirstDisplay Then
                    blnFirstDisplay = False
                    iBellControllerIcon.ShowBalloonTip(10000)
                End If
            Else
                iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Warning
                iBellControllerIcon.BalloonTipTitle = "drameLio Controller Plus Alarm"

                If blnRelayPluggedIn Then
                    iBellControllerIcon.BalloonTipText = "No access to Database." & vbCrLf & "drameLio Controller Plus is standby."
                Else
                    If blnDatabaseIsAccessible Then
                        iBellControllerIcon.BalloonTipText = "* USB relay is not connected."
                    Else
                        iBellControllerIcon.BalloonTipText = "* USB relay & Database are both inaccessible." & vbCrLf & "drameLio Controller Plus is standby."
                    End If
                End If

                iBellControllerIcon.ShowBalloonTip(9000)
            End If

            ' Ensures DisplayAndLogStatus runs on the first call regardless of change flags.
            Static blnFirstTimeToChangeMediaDrive As Boolean = True

            If blnStatusChanged Or blnDriveIsChanged Or blnFirstTimeToChangeMediaDrive Then
                blnFirstTimeToChangeMediaDrive = False
                DisplayAndLogStatus()
            End If
        Catch ex As Exception
            objLog.TraceLog("IndicateStatusByBalloontip() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub

    ''' <summary>
    ''' Trims the status list once it exceeds 120 entries, removing from the top so the oldest go
    ''' first. The counter starts at Count - 1 and the loop stops once it drops below 60. For
    ''' example, 121 items give intIndex 120, the loop removes 61 items, and 60 remain; any starting
    ''' size over 120 ends at 60.
    ''' </summary>
    Private Sub CheckAndReduceStatusListboxSize()
        Try
            If lstboxStatus.Items.Count > 120 Then
                ' Reduce the listbox size to 60
                Dim intIndex As Integer = lstboxStatus.Items.Count - 1
                Dim blnContinue As Boolean = True

                Do While blnContinue
                    lstboxStatus.Items.Remove(lstboxStatus.Items(0))

                    intIndex -= 1
                    If intIndex < 60 Then
                        blnContinue = False
                    End If
                Loop
            End If

            ' With more than ten entries, scrolls so the top visible row is three from the end,
            ' keeping the newest lines in view.
            If lstboxStatus.Items.Count > 10 Then
                lstboxStatus.TopIndex = lstboxStatus.Items.Count - 3
            End If
        Catch ex As Exception
            objLog.TraceLog("CheckAndReduceStatusListboxSize() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub

End Class
