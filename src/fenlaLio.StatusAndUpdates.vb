Imports System.Management
Imports System.IO
Imports iBell_Lib


Partial Public Class fenlaLio
    Inherits System.Windows.Forms.Form

    Private Sub DisplayAndLogStatus()
        'This sub display and log current device status accordingly based on the bell device and its hardware connection
        'The "Play"/"Stop" bell button is also enabled/disabled based on device status.

        CheckAndReduceStatusListboxSize()

        Try
            'Use separated string veriable vs. one single string to concatenate device and/or database connection status because they 
            'may happen in different timer loops
            Dim strRelayConnectionStatusMessage As String = ""
            Dim strSpeakerConnectionStatusMessage As String = ""
            Dim strAlarmMessage As String = ""
            Dim strDatabaseStatusMessage As String = ""
            Dim strDeviceStatusLogMessage As String = ""
            Dim strAlarmLogMessage As String = ""
            Dim strDatabaseStatusLogMessage As String = ""

            ' Each Static keeps its value between calls, so every section runs only when its input
            ' differs from the last call, and repeated calls add nothing to the list. The -1
            ' starting values force the device and alarm sections on the first call.
            Static intPreviousBellDevice As Integer = -1
            ' Because this starts False, the database section first runs when the database is
            ' found accessible. An inaccessible database at start-up adds no message here.
            Static blnPreviousDatabaseStatus As Boolean = False
            Static intPreviousAlarmDevice As Integer = -1
            Static blnPreviousAlarmRelayStatus As Boolean = False
            Static intPreviousTrafficLightIndex As Integer = -1
            Static blnPreviousRelayConnectionStatus As Boolean = False
            Static blnPreviousAudioFileAccessible As Boolean = False

            ' Starts at the previous index, so with no change the light stays as it is and the
            ' redraw below is skipped.
            Dim intNewTrafficLightIndex As Integer = intPreviousTrafficLightIndex
            ' Holds the code from CheckAlarmAudioFile, where 0 means OK and 1 to 4 name the faulty
            ' alarm files.
            Dim intAlarmAudioCode As Integer

            'First handle the iBell device status reminders
            If intPreviousBellDevice <> intBellDeviceType _
                Or blnPreviousAudioFileAccessible <> blnRingtonAudioIsAccessible _
                Or blnPreviousRelayConnectionStatus <> blnRelayIsConnected Then
                'There is a change in bell device or audio bell device or relay device

                'Save current settings
                intPreviousBellDevice = intBellDeviceType
                blnPreviousRelayConnectionStatus = blnRelayIsConnected
                blnPreviousAudioFileAccessible = blnRingtonAudioIsAccessible

                'Determine the device status reminder based on current settings.
                Select Case intBellDeviceType
                    Case 1 'For relay device
                        If blnRelayIsConnected Then
                            intNewTrafficLightIndex = gcintGreen 'bell device operational: green light
                            btnRingOrStopBell.Enabled = True
                            strRelayConnectionStatusMessage = "USB relay is connnected."
                            ' The alarm warning is cleared only when the alarm uses the same
                            ' device that just proved operational.
                            If intAlarmDeviceType = 1 Then
                                lblAlarmWarning.Text = ""
                            End If
                        Else
                            intNewTrafficLightIndex = gcintRed 'bell device non-operational: red light
                            btnRingOrStopBell.Enabled = False
                            strRelayConnectionStatusMessage = "* USB relay is Not connnected."
                            strDeviceStatusLogMessage = "The iBell Controller Plus is Not operational."
                        End If

                    Case 2 'For audio speaker device
                        ' The audio file is checked again here. blnRingtonAudioIsAccessible only
                        ' triggers this section when it changes.
                        If CheckRingtonAudioFile() Then
                            intNewTrafficLightIndex = gcintGreen
                            btnRingOrStopBell.Enabled = True
                            strSpeakerConnectionStatusMessage = "Audio bell Is operational."
                            If intAlarmDeviceType = 2 Then
                                lblAlarmWarning.Text = ""
                            End If
                        Else
                            intNewTrafficLightIndex = gcintRed
                            btnRingOrStopBell.Enabled = False
                            strSpeakerConnectionStatusMessage = "* Audio Bell Is Not operational."
                            strDeviceStatusLogMessage = "* Warning: Controller Plus is Not operational."
                        End If


                    Case 3 'For both relay and speaker devices
                        'Check scenarios in the following order.

                        If blnRelayIsConnected And CheckRingtonAudioFile() Then
                            intNewTrafficLightIndex = gcintGreen
                            btnRingOrStopBell.Enabled = True
                            strRelayConnectionStatusMessage = "Both electrical bell And audio bell are operational."
                            If intAlarmDeviceType = 3 Then
                                lblAlarmWarning.Text = ""
                            End If

                        ElseIf Not blnRelayIsConnected And Not CheckRingtonAudioFile() Then
                            intNewTrafficLightIndex = gcintRed 'Bell device non-operational: red light
                            btnRingOrStopBell.Enabled = False
                            strRelayConnectionStatusMessage = "* USB relay is Not connnected."
                            strSpeakerConnectionStatusMessage = "* Audio bell is Not operational."
                            strDeviceStatusLogMessage = "* Warning: Controller Plus is Not operational."

                        ElseIf blnRelayIsConnected And Not CheckRingtonAudioFile() Then
                            ' One bell still works, so ringing stays enabled.
                            intNewTrafficLightIndex = gcintYellow ' Bell device partially operational: Yellow light
                            btnRingOrStopBell.Enabled = True
                            strRelayConnectionStatusMessage = "USB relay is connnected. Controller Plus is partially operational."
                            strSpeakerConnectionStatusMessage = "* Warning: Audio bell is Not operational."
                            strDeviceStatusLogMessage = strSpeakerConnectionStatusMessage

                        ElseIf Not blnRelayIsConnected And CheckRingtonAudioFile() Then
                            intNewTrafficLightIndex = gcintYellow
                            btnRingOrStopBell.Enabled = True
                            strRelayConnectionStatusMessage = "Audio bell is operational. Controller Plus is partially operational."
                            strSpeakerConnectionStatusMessage = "* Warning: USB Relay is Not connected. Electrical bell is Not operational."
                            strDeviceStatusLogMessage = strSpeakerConnectionStatusMessage
                        End If


                    ' Leaves the light and the ring button as they were.
                    Case Else
                        'For Error checking only
                        'SystemData.BellDeviceType is a read-only property and is controlled by iBell_Lib. Therefore, we do not take actions in case of an error 
                        txtboxBellDevice.Text = "Unknow bell device"
                        logControllerMessageAndAddToStatusBox("Unknown bell device: " & CStr(intBellDeviceType) & vbCrLf & _
                                                                "Please ask your system administrator to check iBell database.")

                End Select

                If strRelayConnectionStatusMessage <> "" Then
                    lstboxStatus.Items.Add(strRelayConnectionStatusMessage)
                    lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
                End If

                If strSpeakerConnectionStatusMessage <> "" Then
                    lstboxStatus.Items.Add(strSpeakerConnectionStatusMessage)
                    lstboxStatus.Items.Add("---------------------------------------------------------------------------------")

                End If

                If strDeviceStatusLogMessage <> "" Then
                    ' Only failures are traced, while success messages go to the list box only.
                    objLog.TraceLog(strDeviceStatusLogMessage, "Controller Plus Log")
                End If

            End If
            '////////////////////////////////////////////////////////////////////////////////////////////////////////////

            'Second - Handle the database checking result
            If blnPreviousDatabaseStatus <> blnDatabaseIsAccessible Then
                'Database status changed!
                blnPreviousDatabaseStatus = blnDatabaseIsAccessible
                If blnDatabaseIsAccessible Then
                    strDatabaseStatusMessage = "Database is accessible."
                    ' The light lowered for the database goes back up when the bell devices work.
                    If intNewTrafficLightIndex = gcintYellow And (intBellDeviceType <> 3 Or (blnRelayIsConnected And CheckRingtonAudioFile())) Then
                        intNewTrafficLightIndex = gcintGreen
                    End If

                Else
                    'For database conectivity problem, the bell device is partially operational: yellow light
                    If intNewTrafficLightIndex = gcintGreen Then
                        intNewTrafficLightIndex = gcintYellow
                    End If
                    strDatabaseStatusMessage = "* Warning: Database is Not accessible."
                    strDatabaseStatusLogMessage = strDatabaseStatusMessage
                End If

                If strDatabaseStatusMessage <> "" Then
                    lstboxStatus.Items.Add(strDatabaseStatusMessage)
                    lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
                End If

                If strDatabaseStatusLogMessage <> "" Then
                    logControllerMessageAndAddToStatusBox(strDatabaseStatusLogMessage)
                End If

            End If

            '////////////////////////////////////////////////////////////////////////////////////////////////////////////

            'Now display the traffic light according to the current device status
            'BugFix: 20110926: Traffic light does not change with bell device status accordingly.
            If intPreviousTrafficLightIndex <> intNewTrafficLightIndex Then
                intPreviousTrafficLightIndex = intNewTrafficLightIndex
                Dim strNewTrafficLightFileName As String = ""

                ' Reached only with 1, 2 or 3, because the index starts at -1 and is only ever set
                ' to those values.
                Select Case intNewTrafficLightIndex
                    Case gcintGreen 'bell device operational: green light
                        strNewTrafficLightFileName = "Green_Light_vtl.bmp"
                    Case gcintYellow 'bell device partially operational: yellow light
                        strNewTrafficLightFileName = "Yellow_Light_vtl.bmp"
                    Case gcintRed 'bell device non-operational: red light
                        strNewTrafficLightFileName = "Red_Light_vtl.bmp"
                End Select
                ChangeTrafficLightImage(strNewTrafficLightFileName)
            End If


            '////////////////////////////////////////////////////////////////////////////////////////////////////////////
            'Check and handle the bell and speaker (electric and audio) alarm options 
            If intPreviousAlarmDevice <> intAlarmDeviceType Or (intAlarmDeviceType <> 2 And blnPreviousAlarmRelayStatus <> blnRelayIsConnected) Then
                intPreviousAlarmDevice = intAlarmDeviceType
                blnPreviousAlarmRelayStatus = blnRelayIsConnected
                lblAlarmWarning.Text = ""
                lblAlarmWarning.ForeColor = Color.Crimson

                If intAlarmDeviceType = 1 Then
                    If blnRelayIsConnected Then
                        strAlarmMessage = "Bell alarm is operational"

                    Else
                        strAlarmLogMessage = "* Warning: Bell alarm is Not operational."
                        lblAlarmWarning.Text = "Bell Alarm Fault"

                    End If
                End If

                ' Checked for every alarm type but used only for types 2 and 3.
                intAlarmAudioCode = CheckAlarmAudioFile()
                If intAlarmDeviceType = 2 Then
                    ' A code outside 0 to 4 leaves the label blank and shows no message.
                    Select Case (intAlarmAudioCode)
                        Case gintAudioReady 'Audio alarm is OK
                            strAlarmMessage = "Audio alarm is operational"

                        Case gintNoAudioFolder 'Audio alarm file is missing/corrupted
                            strAlarmMessage = "* Warning: Audio alarm is Not operational."
                            strAlarmLogMessage = strAlarmMessage
                            lblAlarmWarning.Text = "Audio Alarm Fault"

                        Case gintNoFireAlarmAudio 'Fire audio alarm file is missing/corrupted
                            strAlarmMessage = "* Warning: Fire audio alarm is Not operational."
                            strAlarmLogMessage = strAlarmMessage
                            lblAlarmWarning.Text = "Fire Audio Alarm Fault"

                        Case gintNoLockdownAudio 'Lockdown audio alarm is missing/corrupted
                            strAlarmMessage = "* Warning: Lockdown audio alarm is Not operational."
                            strAlarmLogMessage = strAlarmMessage
                            lblAlarmWarning.Text = "Lockdown Audio Alarm Fault"


                        Case gintNoFireAndLockdownAudio 'Fire audio alarm is missing and/or lockdown audio alarm are missing/corrupted
                            strAlarmMessage = "* Warning: Fire and Lockdown audio alarms are Not operational."
                            strAlarmLogMessage = strAlarmMessage
                            lblAlarmWarning.Text = "Audio Alarm Fault"
                    End Select
                End If

                If intAlarmDeviceType = 3 Then 'For both electrical bell and audio 
                    If intAlarmAudioCode = gintAudioReady And blnRelayIsConnected Then
                        strAlarmMessage = "Alarm is operational"
                        ' Type 3 also traces the success message, while types 1 and 2 trace
                        ' warnings only.
                        objLog.TraceLog(strAlarmMessage, "Alarm Log")

                    ElseIf intAlarmAudioCode <> gintAudioReady And blnRelayIsConnected Then

                        strAlarmMessage = "Warning: Audio alarm is Not operational"
                        strAlarmLogMessage = strAlarmMessage
                        lblAlarmWarning.Text = "Audio Alarm Fault"

                    ElseIf intAlarmAudioCode = gintAudioReady And Not blnRelayIsConnected Then

                        strAlarmMessage = "Warning: Bell alarm is Not operational"
                        strAlarmLogMessage = strAlarmMessage
                        lblAlarmWarning.Text = "Bell Alarm Fault"

                    ElseIf intAlarmAudioCode <> gintAudioReady And Not blnRelayIsConnected Then

                        strAlarmMessage = "Warning: Alarm is Not operational"
                        strAlarmLogMessage = strAlarmMessage
                        lblAlarmWarning.Text = "Alarm Fault"

                    End If
                End If

                If strAlarmMessage <> "" Then
                    lstboxStatus.Items.Add(strAlarmMessage)
                    lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
                End If

                If strAlarmLogMessage <> "" Then
                    objLog.TraceLog(strAlarmLogMessage, "Alarm Log")
                End If
            End If

            ' Called again because this pass may have added up to eight lines.
            CheckAndReduceStatusListboxSize()

        Catch ex As Exception
            ' Previous values set before the exception stay set, so that change is not shown again
            ' on later calls.
            objLog.TraceLog(" DisplayAndLogStatus () Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub

    Public Function CheckDatabaseConnection() As Boolean
        Static blnPreviousCheckingStatus As Boolean = False

        Try

            If objSystemInfo.CheckDatabase Then
                blnDatabaseIsAccessible = True
            Else
                blnDatabaseIsAccessible = False
            End If

            'Only display status once if the database connection status is changed
            If blnPreviousCheckingStatus <> blnDatabaseIsAccessible Then
                ' Only a change triggers a display, and DisplayAndLogStatus also filters by its
                ' own stored values.
                blnPreviousCheckingStatus = blnDatabaseIsAccessible
                DisplayAndLogStatus()
            End If

        Catch ex As Exception
            ' This path leaves blnPreviousCheckingStatus unchanged and does not call
            ' DisplayAndLogStatus.
            blnDatabaseIsAccessible = False
            Dim strMessage As String = "* iBell database Exception: " & ex.Message
            lstboxStatus.Items.Add(strMessage) 'Also add to status listbox

            lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
            lstboxStatus.Items.Add("Please check database and " & vbCrLf & "make sure the table exists and is closed.")
            lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
            CheckAndReduceStatusListboxSize()

            'Logs
            objLog.TraceLog(strMessage, "Controller Plus Log")
            objLog.TraceLog("Please check database and " & vbCrLf & "make sure the table exists and is closed.", "Controller Plus Log")

            'BugFix: Enabling database checking timer here to auto recover from unexpected database disconnection
            intDatabaseCheckingInterval = 5000
            DatabaseCheckingTimer.Interval = intDatabaseCheckingInterval
            DatabaseCheckingTimer.Start()
        End Try

        Return blnDatabaseIsAccessible
    End Function

    Private Function CheckRelayConnection() As Boolean

        'Based on http://stackoverflow.com/questions/6169059/pnp-event-of-usb-device-is-raised-twice-when-attached-to-another-device
        'Device change event is fired twice when plugging is device into usb port when the device is connected to Windows 7 64-bit

        Static blnPreviousRelayConnectionStatus As Boolean = False
        ' Stays False if listing the ports throws, so callers then treat the relay as absent.
        Dim blnRelayConectionStillActive As Boolean = False

        Try

            objAvailableSerialPorts = My.Computer.Ports.SerialPortNames

            ' Presence is judged only by the configured port name appearing in the list. Contains
            ' compares exactly, case included, unlike the case-insensitive comparison in
            ' UpdateSystemData.
            blnRelayConectionStillActive = objAvailableSerialPorts.Contains( _
                spRelaySerialPort.PortName)

            'Only refresh  device connection status related variables if the relay connection status was change.
            'This prevents echoing multiple status reminder/warning because Windows service replayed the device change event.

            If blnPreviousRelayConnectionStatus <> blnRelayConectionStillActive Then
                ' Set before DisplayAndLogStatus because that method reads it.
                blnRelayIsConnected = blnRelayConectionStillActive
                DisplayAndLogStatus()
                blnPreviousRelayConnectionStatus = blnRelayConectionStillActive
            End If

        Catch ex As Exception
            objLog.TraceLog(" CheckRelayConnection() Exception: " & ex.Message, "Controller Plus Log")

        End Try

        ' Returns the current presence even when nothing changed, so the timer can choose its
        ' interval.
        Return blnRelayConectionStillActive
    End Function

    Private Sub RelayCheckingTimer_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles RelayCheckingTimer.Tick

        Try
            ' Stopped during the check so ticks cannot queue up, and restarted with the new
            ' interval.
            RelayCheckingTimer.Stop()
            If CheckRelayConnection() Then
                ' 50000 ms (50 s) between checks while connected, 10000 ms (10 s) while not.
                RelayCheckingTimer.Interval = gcintAfterRelayPluginChecking
            Else
                RelayCheckingTimer.Interval = gcintBeforeRelayPluginChecking
                'Send reminders to show connection status only if the device is in relay mode
                If intBellDeviceType <> 2 Then
                    ShowStatusInBalloontip(True, "USB Relay is not connected. Electrical bell is not operational")
                End If

            End If
            RelayCheckingTimer.Start()
        Catch ex As Exception
            objLog.TraceLog(" RelayCheckingTimer_Tick() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub

    Private Function UpdateSystemData() As Boolean


        Try

            'BugFix: system data update is pending.
            'The root cause of the paused stop is that system data is updated while a drill was previously running.
            'If the alarm and drill data is updated while the previous alarm/drill activity is still in the ringing cycle, some events were paused because of unknown reason.
            'So, the fix here is to postpone the system data update activity until all the alarm/drill activity are stopped completely.
            If blnAlarmIsRunning Or blnDrillIsRunning Then
                logControllerMessageAndAddToStatusBox("An Alarm/Drill is running. Updating system info is postponed.")
                Return True
            End If

            objSystemInfo.RetrieveSystemData()

            'Update serial port name info
            Dim strNewRelayPortName As String = objSystemInfo.SystemData.RelayPort
            ' A Nothing RelayPort throws here and the function returns False. SerialPort also
            ' throws when PortName is set while the port is open, which ends in the same catch.
            If strNewRelayPortName.ToLower <> spRelaySerialPort.PortName.ToLower Then
                spRelaySerialPort.PortName = strNewRelayPortName
                logControllerMessageAndAddToStatusBox("The relay port name is changed to " & spRelaySerialPort.PortName)
            End If

            'Update bell device type
            Dim intNewBellDeviceType As Integer = objSystemInfo.SystemData.BellDeviceType

            'Check audio bell audio file status
            If intNewBellDeviceType <> intBellDeviceType Then
                intBellDeviceType = intNewBellDeviceType

                Select Case intBellDeviceType

                    Case 1 'relay device
                        txtboxBellDevice.Text = "Electric Bell"
                        ' A 2000 ms (2 s) first check. The tick handler then switches to 50 s or
                        ' 10 s.
                        RelayCheckingTimer.Interval = 2000
                        RelayCheckingTimer.Start()
                    Case 2 'audio bell device
                        txtboxBellDevice.Text = "Audio Speaker"
                        RelayCheckingTimer.Stop()
                        'Ping the audio file. if the audio file is broken, an warning message is sent in main control timer
                        blnRingtonAudioIsAccessible = CheckRingtonAudioFile()

                    Case 3 'both relay  device and audio bell device
                        txtboxBellDevice.Text = "Bell & Speaker"
                        RelayCheckingTimer.Interval = 2000
                        RelayCheckingTimer.Start()


                    ' The relay timer keeps whatever state it had.
                    Case Else
                        'SystemData.BellDeviceType should be one of the key values,1, 2, 3, in database. intBellDeviceType is a read-only property and is controlled by iBell_Lib. Therefore, we do not take actions in case of an error 
                        'Check end of module in MainControlTimer.vb for detials 
                        txtboxBellDevice.Text = "* Error: Unknow bell device type"
                        objLog.TraceLog("* Error: Unknow bell device type", "Alarm Log")
                        logControllerMessageAndAddToStatusBox("* Error: Unknown bell device type: " & CStr(intBellDeviceType) & vbCrLf & _
                                                             "Please ask your system administrator to check the database.")
                End Select

                logControllerMessageAndAddToStatusBox("The bell device was updated to " & txtboxBellDevice.Text)

            End If

            Dim intNewAlarmDeviceChoice As Integer = objSystemInfo.SystemData.AlarmDeviceType

            If intNewAlarmDeviceChoice <> intAlarmDeviceType Then
                intAlarmDeviceType = intNewAlarmDeviceChoice
                ' ConfigureAlarmAndDrill runs before the alarm list reload.
                ConfigureAlarmAndDrill()
                'Reload entire alarm list if the device type code is changed because the namelist is organized differently for difference device type
                LoadAlarmDataByDeviceTypeAndSetNameList(True)

                Select Case intAlarmDeviceType

                    Case 1 'relay device
                        txtboxAlarmDevice.Text = "Electric Bell"
                    Case 2 'audio bell device
                        txtboxAlarmDevice.Text = "Audio Speaker"
                    Case 3 'both relay  device and audio bell device
                        txtboxAlarmDevice.Text = "Bell & Speaker"
                    Case Else
                        'SystemData.AlarmDeviceType should be one of the key values,1, 2, 3, in database. It is a read-only property and is controlled by iBell_Lib. Therefore, we do not take actions in case of an error 
                        'Check end of module in MainControlTimer.vb for detials 
                        txtboxAlarmDevice.Text = "* Error: Unknow alarm device type"
                        objLog.TraceLog("* Error: Unknow alarm device type", "Alarm Log")
                        logControllerMessageAndAddToStatusBox("* Error: Unknown alarm device type: " & CStr(intAlarmDeviceType) & vbCrLf & _
                                                             "Please ask your system administrator to check the database.")
                End Select
                logControllerMessageAndAddToStatusBox("The alam and drill options are updated with " & txtboxAlarmDevice.Text & " device type.")
            End If

            ' Runs after both device types are updated, so it compares against the new values, and
            ' it acts only on changes.
            DisplayAndLogStatus()

            ' ProcessMobileAlarmSetting runs only when the setting changes.
            If blnIsMobileAlarmSet <> objSystemInfo.SystemData.SetMobileAlarm Then
                blnIsMobileAlarmSet = objSystemInfo.SystemData.SetMobileAlarm
                ProcessMobileAlarmSetting(blnIsMobileAlarmSet)
            End If


        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* UpdateSystemData() Exception: " & ex.Message)

            Return False
        End Try

        Return True
    End Function

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        Dim objCopyData As CopyData

        Try


            ' Only the cbData field of the sender's data is read, and it is used as the update
            ' request code. WM_COPYDATA and WM_DEVICECHANGE are handled here and never passed on to
            ' MyBase.WndProc.
            If m.Msg = WM_COPYDATA Then
                objCopyData = m.GetLParam(GetType(CopyData))
                ProcessRequestForUpdate(objCopyData.cbData)

            ElseIf m.Msg = WM_DEVICECHANGE Then
                ' WParam contains the change type
                If m.WParam.ToInt32() = DBT_DEVICEARRIVAL Then

                    ' Arrival and removal both re-check, since the port list decides. Other change
                    ' types are ignored.
                    CheckRelayConnection()
                ElseIf m.WParam.ToInt32() = DBT_DEVICEREMOVECOMPLETE Then

                    CheckRelayConnection()
                End If

            Else

                MyBase.WndProc(m)

            End If

        Catch ex As Exception
            objLog.ModelessDisplayAndLog(" WndProc() Exception: " & ex.Message, "Controller Plus Log")
        End Try

    End Sub

    Private Sub ProcessRequestForUpdate(ByVal intCode As Integer)
        'Write item codes into DB for request checking
        intUpdateRequestIndicator = intCode

        Try
            Dim strUpdateStatus As String = ""

            ' Codes are 1 bell timetable, 5 system info, 3 alarm data and 4 drill schedule. Any
            ' other code matches no case, logs an empty status and stays pending.
            Select Case intCode

                Case 1
                    If blnBellTimetableIsPaused Then
                        strUpdateStatus = "Class bell timetable is paused. Updating today's bell timetable is postponed."
                    ElseIf blnAlarmIsRunning Or blnDrillIsRunning Then
                        strUpdateStatus = "An alarm/drill is running. Updating today's bell timetable is postponed."
                    Else
                        If SetupBellTimetableAndTimer(Today()) Then
                            strUpdateStatus = "Today's bell timetable is updated as requested"
                            intUpdateRequestIndicator = 0
                        End If
                    End If


                Case 5
                    If blnDrillScheduleIsPaused Then
                        strUpdateStatus = "Drill schedule is paused. Updating system info is postponed."

                    ElseIf blnAlarmIsRunning Or blnDrillIsRunning Then
                        strUpdateStatus = "An alarm/drill is running.  Updating system info is postponed."

                    Else
                        logControllerMessageAndAddToStatusBox("Updating system info as requested.")

                        If UpdateSystemData() Then
                            strUpdateStatus = "System info is updated as requested."
                            intUpdateRequestIndicator = 0

                        End If
                    End If

                Case 3

                    If blnAlarmIsRunning Or blnDrillIsRunning Then
                        strUpdateStatus = "An alarm/drill is running. Alarm update is postponed."

                    Else
                        logControllerMessageAndAddToStatusBox("Updating alarm data is as requested.")
                        If LoadAlarmDataByDeviceTypeAndSetNameList(False) Then
                            strUpdateStatus = "Alarm settings are updated as requested."
                            objLog.TraceLog(strUpdateStatus, "Alarm Log")
                            intUpdateRequestIndicator = 0
                        End If
                    End If

                Case 4

                    If blnDrillScheduleIsPaused Then
                        strUpdateStatus = "Drill schedule is paused. Drill updateis postponed."
                    ElseIf blnAlarmIsRunning Or blnDrillIsRunning Then
                        strUpdateStatus = "An alarm/drill is running. Drill update is postponed."
                    Else

                        ' A False result, including a day with no drills, leaves the request
                        ' pending and disables the drill pause button.
                        If LoadDayDrillScheduleAndSetupTimer(Today(), False) Then
                            intUpdateRequestIndicator = 0

                            strUpdateStatus = "Drill data is updated as requested."
                            If Not btnPauseOrResumeDrillSchedule.Enabled Then btnPauseOrResumeDrillSchedule.Enabled = True
                        Else
                            strUpdateStatus = "Updating drill data as requested: No alarm drills today."
                            If btnPauseOrResumeDrillSchedule.Enabled Then btnPauseOrResumeDrillSchedule.Enabled = False
                        End If

                    End If

            End Select
            logControllerMessageAndAddToStatusBox(strUpdateStatus)

        Catch ex As Exception
            objLog.TraceLog("* ProcessRequestForUpdate() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub

    Private Sub CheckAndProcessDelayedUpdateRequest()
        'Following up the previous update request postponed by alarm/drill event
        If intUpdateRequestIndicator <> 0 Then
            ' Zero means nothing is pending. Otherwise the stored code is replayed and cleared
            ' only on success.
            ProcessRequestForUpdate(intUpdateRequestIndicator)
        End If
    End Sub

    Private Sub MidnightOperationTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MidnightOperationTimer.Tick
        'Daily processing

        Dim dtDayAfterLoading As Date
        Dim strMessage As String = ""

        Try
            ' Stopped first so the tick cannot repeat while the interval is recomputed.
            MidnightOperationTimer.Stop()

            'Get the day after the operation will run
            If dtMidnightOperationDate = Today.AddDays(-1) Then
                dtDayAfterLoading = Today.AddDays(1)
            Else
                dtDayAfterLoading = Today()
            End If

            'Set the load on time
            Dim dtMidnightOperationTime As Date = CDate(CStr(dtDayAfterLoading) & strMidnightAutoLoadingTime)
            Dim objTimeSpan As TimeSpan = dtMidnightOperationTime.Subtract(Now)
            Dim lngTimeDiff As Long = 0
            ' Whole seconds to the target, rounded up when a fraction remains. For example, 1 day
            ' 2 h 3 min 4.5 s gives 86400 + 7200 + 180 + 4 + 1 = 93785 s. A target in the past
            ' gives zero or less.
            lngTimeDiff = (objTimeSpan.Days * 86400 + objTimeSpan.Hours * 3600 + objTimeSpan.Minutes * 60 + objTimeSpan.Seconds)
            If objTimeSpan.Milliseconds > 0 Then lngTimeDiff = lngTimeDiff + 1

            If lngTimeDiff > 0 Then
                'Use long casting to address problem caused by really large time gap during testing
                MidnightOperationTimer.Interval = CInt(lngTimeDiff * 1000)
                MidnightOperationTimer.Start()

                ' The license is checked only on ticks that set a future target, not on the
                ' one-second retries.
                If Not ValidateLicenseAndActivation() Then
                    TerminateBeforeOpen("Validating license failed. The application is closing.")
                End If
            Else

                'BugFix: Timer didn't reset if the midnight update is more than 1 day delayed. Therefore, a loop is created here
                'until the timer is reset the tomorrow.
                MidnightOperationTimer.Interval = 1000
                MidnightOperationTimer.Start()
            End If


            'BugFix: Auto-Pause drill to be resumed at midnight if necessary, i.e. a drill is unexpectedly paused the day before the mid-night running of the program.
            'This will be the work-around for the time being.
            'Put it before the operation to update the drill schedule for resuming the paused drill

            If blnAlarmIsRunning Then
                ' Tried again each second until the alarm ends.
                MidnightOperationTimer.Interval = 1000
                Return
            End If


            '////////////////////////////////////////////////////

            AutoResumeDrillScheduleAndBellTimetable()

            'Database Updates
            'BugFix: By running all database updates before the current day, before the new alarms strat in the next day, the system 
            'avoids accidentally running an alarm too early, i.e., two midnight alarms on two day, including March 12, may happen in less than one minute 
            'if the second alarm is set up earlier than the first one because the clock just jumps ahead early on March 13 but the first alarm is still active. 
            'Initially, the database update for the day starts when the first alarm  of the day runs after midnight.
            'These database update activities at midnight helps resolve the problem that leads to an accidental alarm.


            'Setup class bell system functions
            strMessage = "Loading bell timetable and drill schedule by midnight."


            If SetupBellTimetableAndTimer(dtDayAfterLoading) Then
                strMessage = "The bell timetable on " & dtDayAfterLoading.ToShortDateString & " is loaded."

            Else
                'API is not responding or database on midnight event is not accessible
                'Try to reconnect in the main timer

                strMessage = "* MidnightOperationTimer_Tick() Error: " & _
                            "Loading bell timetable on " & dtDayAfterLoading.ToShortDateString & " failed." & vbCrLf & _
                            "* Please check iBell database."

                iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Warning
                iBellControllerIcon.BalloonTipTitle = "iBell Warning"
                iBellControllerIcon.BalloonTipText = "Loading bell timetable on " & dtDayAfterLoading.ToShortDateString & " failed."
                ' 345600000 ms is 96 hours.
                iBellControllerIcon.ShowBalloonTip(345600000)
                ' Only the flag changes here, and no status display is triggered.
                blnDatabaseIsAccessible = False

            End If
            logControllerMessageAndAddToStatusBox(strMessage)

            'Setup class bell system functions
            strMessage = "Loading drill schedule on " & dtDayAfterLoading.ToShortDateString


            'Now import the drill data into iBell timer table. The running program will scan this table to run the drill activities.
            'Execute the drill data related activities in the order in the following section
            If LoadDayDrillScheduleAndSetupTimer(dtDayAfterLoading, False) Then
                strMessage = "The drill schedule on " & dtDayAfterLoading.ToShortDateString & " is loaded."
            Else
                strMessage = "No alarm drills on " & dtDayAfterLoading.ToShortDateString
            End If

            'Save Metadata
            dtMidnightOperationDate = Today()

            logControllerMessageAndAddToStatusBox(strMessage)

            'BugFix:11222011P02_DB WriteLock Activation Timeout
            CheckAlarmUserConnectionTimeout()

            'Midnight Operation Database Maintenance
            ' Following database maintenance activities will take long time. 
            'Put these activities at the end of the list to ensure that the database lock and drill schedule can be completed 
            'Write system log files to database

            'BugFix: Moved system log maintenance to the end of the midnight database maintenance
            objLog.ManageSystemLogfiles(dtDayAfterLoading)

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* MidnightOperationTimer_Tick() Exception: " & ex.Message)
        End Try
    End Sub

    Private Sub AutoResumeDrillScheduleAndBellTimetable()
        Try
            ' Guarded here too, so the resume is skipped during an alarm whoever calls it.
            If blnAlarmIsRunning Then Return

            Dim strDrillScheduleStatusMessage As String = "Drill schedule is resumed at midnight."
            Dim strTimetableStatusMessage As String = "Class bell timetable is resumed at midnight."

            ' Pause state is read from the button captions, so these strings must match the
            ' captions exactly, case included.
            If btnPauseOrResumeDrillSchedule.Text = "Resume Drill Schedule" Then
                btnPauseOrResumeDrillSchedule.PerformClick()
                logControllerMessageAndAddToStatusBox(strDrillScheduleStatusMessage)
            End If

            If btnPauseOrResumeTimetable.Text = "Resume Bell Timetable" Then
                btnPauseOrResumeTimetable.PerformClick()
                logControllerMessageAndAddToStatusBox(strTimetableStatusMessage)
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox(" AutoResumeDrillScheduleAndBellTimetable() Exception: " & ex.Message)
        End Try
    End Sub



End Class
