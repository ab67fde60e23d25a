Imports iBell_Plus_Lib
Imports System.Security
Imports System.Windows.Forms
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.ComponentModel
Imports AxWMPLib

Partial Public Class fenlaLio
    Inherits Form

    Private WithEvents btnFire As System.Windows.Forms.Button

    '=============================================Fields=========================================================== 
    Private objLogin As fclsLoginControllerPlus = New fclsLoginControllerPlus(False, False)
    '********************************************** Server side variables *****************************************************************************
    Private Shared ID_Socket_dict As New Dictionary(Of Integer, System.Net.Sockets.TcpClient)
    ''' <summary>
    ''' These dictionaries are keyed by the same connection ID as ID_Socket_dict. They are Shared,
    ''' so they belong to the class and not to one form instance.
    ''' </summary>
    Private Shared ID_Username_dict As New Dictionary(Of Integer, String)
    Private Shared ID_LoginCount_dict As New Dictionary(Of Integer, Integer)
    Private Shared ID_Verification_dict As New Dictionary(Of Integer, Boolean)
    Private Shared ID_ConnetionStartTime_dict As New Dictionary(Of Integer, DateTime)
    Private Shared intMaxLoginNum As Integer = intcstDefaultMaxUserLogin

    ''' <summary>
    ''' This field initializer runs when the form is constructed. Parse throws if strcstIP is not a
    ''' valid IP address, so a bad value stops the form from being created.
    ''' </summary>
    Private localAddr As System.Net.IPAddress = System.Net.IPAddress.Parse(strcstIP)
    Private intConnectionID As Integer = 0
    Private strClientData As String = "" 'The information received from the host. 
    Private strInData As String = ""

    Private intIndataUserID As Integer = -1
    Private strType As String = ""
    Private strMessage As String = ""
    Private strUsername As String = ""
    '********************************************** Server side variables *****************************************************************************


    '********************************************* End-Of-Class Declarations *****************************************************************************

    Public Sub New()
        InitializeComponent()

        ' BackgroundWorker throws InvalidOperationException on ReportProgress or CancelAsync
        ' unless these are enabled.
        With bgwWorkerOnServer
            .WorkerReportsProgress = True
            .WorkerSupportsCancellation = True
        End With
    End Sub

#Region "Controller Started"

    Private Sub fenlaLioPlus_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            'Get iBell app common root path
            str_iBellRoot = ""

            ' When running under the debugger, resources are read from a fixed development folder
            ' instead of the executable's folder.
            If System.Diagnostics.Debugger.IsAttached Then
                str_iBellRoot = "C:\iBell Development Resources"
            Else
                str_iBellRoot = System.Windows.Forms.Application.StartupPath
            End If

            ' Reset every status flag before any check, so that an early exit leaves them in a
            ' known state.
            blnControllerIsClosing = False
            blnTerminateBeforeOpen = False
            intUpdateRequestIndicator = 0
            blnIsMobileAllClearRequest = False
            blnIsMobileAlarmUser = False

            blnRelayIsConnected = False
            blnDatabaseIsAccessible = False
            blnAlarmAudioIsAccessible = False
            blnRingtonAudioIsAccessible = False
            blnBellTimetableIsPaused = False
            blnDrillScheduleIsPaused = False
            blnDrillIsRunning = False

            intOperationStatus = -1 'system operation status is unknown.

            strTrafficLightImageFolderPath = str_iBellRoot & "\Image Files"

            'Log audit record into the daily log file.
            objLog = New clsMessageLog(str_iBellRoot)
            objLog.ManageSystemLogfiles(Today)

            ' The single-instance check comes before the start trace, so a second instance records
            ' only this message and not a start record.
            If AnInstanceAlreadyRunning() Then 'Only one instance of iBell Controller Plus is allowed to run  concurrently.
                objLog.ModelessDisplayAndLog("An instance of iBell Controller Plus program is already running." & vbNewLine &
                                      "Its icon is on the Notificatoin area (at the right bottom on the desktop)" & vbNewLine &
                                      "Please you could double click the icon to open it.",
                                      "Controller Plus Log")
                blnControllerIsClosing = True
                ' Close() does not end this handler, so Exit Sub is still needed to stop the rest
                ' of the startup from running.
                Me.Close()
                Exit Sub
            End If

            objLog.TraceLog("------ Start of iBell Controller Plus ------ ", "Controller Plus Log")

            objSystemInfo = New clsSystemInfo(str_iBellRoot)

            If Not objSystemInfo.CheckDatabase() Then 'Quit the program if the database is not there at the application startup time.
                objLog.ModelessDisplayAndLog("Database not found. iBell Controller Plus is exiting.", "Controller Plus Log")
                objLog.TraceLog("------ End of iBell Controller Plus ------ ", "Controller Plus Log")
                blnControllerIsClosing = True
                Me.Close()
                Exit Sub
            End If

            If Not objSystemInfo.RetrieveSystemData() Then 'Retrieve iBell system data
                objLog.ModelessDisplayAndLog("System data is invalid. iBell Controller Plus is exiting.", "Controller Plus Log")
                objLog.TraceLog("------ End of iBell Controller Plus ------ ", "Controller Plus Log")
                blnControllerIsClosing = True
                Me.Close()
                Exit Sub
            End If

            ' This flag is set only after both the database check and the system data check have
            ' passed.
            blnDatabaseIsAccessible = True

            If Not ValidateLicenseAndActivation() Then
                TerminateBeforeOpen("ValidateLicenseAndActivation failed.")
                Exit Sub
            End If

            ' The login is asked for only when the system data has VerifyingUser set. Otherwise
            ' startup goes straight on.
            If objSystemInfo.SystemData.VerifyingUser Then
                If Not VerifyUser() Then
                    objLog.ModelessDisplayAndLog("Login failed or cancelled. iBell Controller Plus is exiting.", "Controller Plus Log")
                    objLog.TraceLog("------ End of iBell Controller Plus ------ ", "Controller Plus Log")
                    blnControllerIsClosing = True
                    Me.Close()
                    Exit Sub
                End If
            End If

            ' The port name must be set before CheckRelayConnection below, which reports
            ' spRelaySerialPort.PortName.
            spRelaySerialPort.PortName = objSystemInfo.SystemData.RelayPort 'Set the serial port to the port stores in systemData 
            strDbConnectionString = objSystemInfo.DbConnectionString

            objLog.TraceLog("------ iBell Controller Plus starting ------", "Controller Plus Log")

            'Instantiate global system objects
            objBellSettings = New DayBellSettings

            btnHide.Select()

            dtMidnightOperationDate = Today.AddDays(-1) ': IMPORTANT: This setting is to force the TimerForMidngihtOperation sets up for the real intended date (today) when the controller is started.
            blnTomorrowSettingsIsLoaded = False
            strMidnightAutoLoadingTime = " 11:59:50 PM"
            SetupIntervalForMidnightOperationTimer() ': for loading tomorrow's settings of database at midnight 23:59:50 Windows time.

            AxWindowsMediaPlayer.Visible = False

            intBellDeviceType = objSystemInfo.SystemData.BellDeviceType 'Get the bell device type held by system data
            ' Only codes 1, 2 and 3 are accepted. Any other value closes the controller before
            ' relays, timers or the timetable are touched.
            Select Case intBellDeviceType 'Select a bell device name for txtboxBellDevice according to intBellDeviceType selected
                Case 1
                    txtboxBellDevice.Text = "Electric Bell"
                Case 2
                    txtboxBellDevice.Text = "Audio Speaker"
                Case 3
                    txtboxBellDevice.Text = "Bell & Speaker"
                Case Else
                    logControllerMessageAndAddToStatusBox("Unknown bell device type " & intBellDeviceType & vbNewLine &
                                          "Please ask your system administrator to check the database.")

                    blnControllerIsClosing = True
                    Me.Close()
                    Exit Sub
            End Select

            intAlarmDeviceType = objSystemInfo.SystemData.AlarmDeviceType 'Get the arlarm device type held by system data.
            ' This follows the same rule as the bell device: any code outside 1 to 3 closes the
            ' controller.
            Select Case intAlarmDeviceType 'Select an alarm(Warning Signal:) device name for txtboxAlarmDevice according to intAlarmDeviceType selected
                Case 1
                    txtboxAlarmDevice.Text = "Electric Bell"
                Case 2
                    txtboxAlarmDevice.Text = "Audio Speaker"
                Case 3
                    txtboxAlarmDevice.Text = "Bell & Speaker"
                Case Else
                    logControllerMessageAndAddToStatusBox("Unknown alarm device type " & intAlarmDeviceType & vbNewLine &
                                          "Please ask your system administrator to check the database.")

                    blnControllerIsClosing = True
                    Me.Close()
                    Exit Sub
            End Select

            blnIsMobileAlarmSet = objSystemInfo.SystemData.SetMobileAlarm 'value = True when SetMobileAlarm = "Y",otherwise it's False.

            ' Types 1 and 3 drive the relay; type 2 drives the speaker only. The relay timer
            ' starts whether or not this first check succeeded.
            If intBellDeviceType <> 2 Then 'only query the relay if the bell device is Relay if it's not Speaker only.
                If Not CheckRelayConnection() Then
                    objLog.ModelessDisplayAndLog("USB Serial Port (" & spRelaySerialPort.PortName & ") for the USB relay was not found. " & vbNewLine &
                      "Please make sure the USB relay is plugged in.", "Controller Plus Log")
                End If

                ' 2000 ms means the first Tick comes two seconds after Start and then every two
                ' seconds.
                RelayCheckingTimer.Interval = 2000 'work starts only after two seconds of the controller starting.
                RelayCheckingTimer.Start()
            End If

            ' 5000 ms: the database is checked every five seconds after the first wait.
            DatabaseCheckingTimer.Interval = 5000 'work starts only after five seconds of the controller starting.
            DatabaseCheckingTimer.Start()

            ConfigureAlarmAndDrill()

            ' Today's timetable is loaded only before 11:59:01 PM. Later than that, loading is
            ' left to the midnight operation set up above, which runs at 11:59:50 PM for the next
            ' day.
            If Now < CDate(Today & " 11:59:01 PM") Then
                logControllerMessageAndAddToStatusBox("Loading today's bell timetable.")
                SetupBellTimetableAndTimer(Today)
            End If

            ' 50000 ms means update checks run every 50 seconds.
            CheckUpdateTimer.Interval = 50000
            CheckUpdateTimer.Start()

            ' "D" is the long date pattern of the current culture.
            txtboxDate.Text = Today.ToString("D")
            ' 1000 ms refreshes the clock display once a second.
            DigitalTimer.Interval = 1000
            DigitalTimer.Start()

            ' Places the window 10 pixels from the top left corner of the screen.
            Me.Location = New System.Drawing.Point(10, 10)

            '*********************************************** Mobile alarm part *******************************************
            blnIsMobileAlarmServerStarted = False
            blnIsMobileAlarmControlSet = False

            bgwWorkerOnServer.WorkerSupportsCancellation = True
            bgwWorkerOnServer.WorkerReportsProgress = True

            ProcessMobileAlarmSetting(blnIsMobileAlarmSet) 'when the mobile alarm mode is set, work starts either alarm audio OR text message if the other one(s) is missing.

        Catch ex As Exception
            ' A start that fails partway is shown, logged and closes the controller.
            TerminateBeforeOpen("BellController_Load() Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when the category code check fails, when the category is unknown on first run,
    ''' when the licence statement is empty, or when any exception occurs. A licence statement that
    ''' is not empty is shown on the form.
    ''' </summary>
    Private Function ValidateLicenseAndActivation() As Boolean
        ValidateLicenseAndActivation = False

        'Version Spec. - the license category code of this version.
        Const intLicenseCategoryCode As Integer = 1821985

        Try
            Dim objLicenseAndActivationInfo As New LicenseAndActivationInfo(str_iBellRoot, True)

            'Version Spec. - if it's internal test/review version, set the blnIsTestVersion to True. Otherwise set it to False.
            objLicenseAndActivationInfo.GetInitialCode()

            If Not objLicenseAndActivationInfo.VerifyLicenseCategoryCodeInDllandDb() Then
                TerminateBeforeOpen("The application is closing.")
                Return False
            End If

            'Version Spec. - Normally, generate a message asking the user to enter the license code after the version updating finishes. Otherwise, put the default license code in directly.
            If objLicenseAndActivationInfo.IsFirstTimeRun() Then
                ' intLicenseCategoryCode is a constant, so only the case matching its value can
                ' run in a given build. The other cases take effect only when the constant is
                ' changed.
                Select Case intLicenseCategoryCode
                    Case 2742012 'Trial
                        If Not objLicenseAndActivationInfo.AddTrialorDataInRegAndDB() Then TerminateBeforeOpen("The application is closing.")

                    Case 1012015 'Lease
                        If Not objLicenseAndActivationInfo.ResetLeaseStartDateInDbIfRequired() Then TerminateBeforeOpen("The application is closing.")
                        If Not objLicenseAndActivationInfo.AddLeaseOrPurchaseIndicatorInReg() Then TerminateBeforeOpen("The application is closing.")

                    Case 1821985 'Activated

                    Case Else
                        TerminateBeforeOpen("License Code is invalid. The application is closing.")
                        Return False
                End Select

                ValidateLicenseAndActivation = True

            Else
                ' The same constant selects the branch here, so with 1821985 only the Activated
                ' case runs and no reminder is shown.
                Select Case intLicenseCategoryCode
                    Case 1012015, 2742012 'Lease, Trial
                        If objLicenseAndActivationInfo.TimeIsUpForTrialOrLeaseExpiryReminder Then
                            ' This becomes the message text, for example 5 gives "Trial period
                            ' will be expired in 5 days."
                            Dim intremaingDays As Integer = objLicenseAndActivationInfo.TrialOrLeaseRemainingDays
                            Dim strRemainingDaysHeader As String = ""
                            Dim strremainingDays As String
                            Dim strTypeName As String = "Trial "

                            strRemainingDaysHeader = "Trial period will be expired in "
                            ' Zero or negative remaining days means the period has already run
                            ' out.
                            If intremaingDays <= 0 Then
                                TerminateBeforeOpen(strTypeName & " has expired. The application is closing.")
                            End If
                            strremainingDays = intremaingDays
                            strRemainingDaysHeader = strRemainingDaysHeader & strremainingDays & " days."
                            MessageBox.Show(strRemainingDaysHeader)
                        End If

                    Case 1821985 'Activated
                        ' nothing
                    Case Else
                        ' nothing
                End Select
                ValidateLicenseAndActivation = True
            End If

            Dim strLicenseStatement As String = objLicenseAndActivationInfo.GetLicenseStatement()
            ' Both Nothing and an empty string count as an invalid statement.
            If String.IsNullOrEmpty(strLicenseStatement) Then
                TerminateBeforeOpen("License Statement is invalid. The application is closing.")
                Return False
            Else
                SetLicenseStatementInForm(strLicenseStatement)
                ValidateLicenseAndActivation = True
            End If

            Return True

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("ValidateLicenseAndActivation() Exception: " & ex.Message)
            objLog.TraceLog("ValidateLicenseAndActivation() Exception: " & ex.Message, "Alarm Log")
            Return False
        End Try

    End Function


#End Region

End Class
