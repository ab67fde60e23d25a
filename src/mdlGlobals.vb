''' <summary>
''' Holds the program-wide constants shared by the bell controller. They cover product and trial
''' limits, log and image paths, and database table, column, stored-procedure and parameter names.
''' They also cover Windows message and USB relay event codes, status and audio-check result codes,
''' timer values, and display text for bell actions and alarms. Every member is a compile-time
''' constant with no state or methods, so callers read the values directly and a change here reaches
''' all users at the next build. Several groups are small integer codes that callers compare, and
''' each value within a group is distinct.
''' </summary>
Public Module mdlGlobals

    '=============================================================================================================================
    '                                                       Preperation for Version V2.0
    '=============================================================================================================================
    ' 1 - Quick Delay Error Recovery property added

    Public Const gcstrVersion As String = "iBell Plus v2.0"

    ''' <summary>
    ''' The trial end date is held as text rather than a Date, so code comparing it against the
    ''' current date must parse it first.
    ''' </summary>
    Public Const strTrialEndDate As String = "31/12/2012"

#Region "All Control Options"

    Public Const gcintControllerLicencedCode As Integer = 1591954

    Public Const gcintMaxDaysOfTrial As Integer = 150
    Public Const gcintMinDaysOfTrial As Integer = 10

#End Region

#Region "Setting Paramters"
    ''' <summary>
    ''' This folder path has no trailing backslash, so a file name joined to it needs a separator,
    ''' unlike the image path further down.
    ''' </summary>
    Public Const gcstrLogPath As String = "C:\BellControllerLog"

    Public Const gcstrDbError As String = "iBell Controller DB Error"

    ''' <summary>
    ''' The trailing space lets a stored-procedure name be appended directly. For example,
    ''' gcEXECUTE_ &amp; gcspGetSystemInfo gives "EXECUTE spGetSystemInfo".
    ''' </summary>
    Public Const gcEXECUTE_ As String = "EXECUTE "

    Public Const gcintZero As Integer = 0

#End Region

#Region "Table Name & Stored Procedure Name"

    ''' <summary>
    ''' Each of the odd and even tables has a matching trio of get-row, get-bell-string and
    ''' update-adopted procedures below. Code that picks one table must use the procedures of the
    ''' same parity.
    ''' </summary>
    Public Const gcstrSpecificDayOddTblName As String = "SpecificDayOdd"
    Public Const gcstrSpecificDayEvenTblName As String = "SpecificDayEven"
    Public Const gcstrSystemInfoTblName As String = "SystemInfo"
    Public Const gcstrUserAccountTblName As String = "UserAccount"

    Public Const gcspGetRowInSpecificDayOdd As String = "spGetRowInSpecificDayOdd"
    Public Const gcspGetBellStringInSpecificDayOdd As String = "spGetBellStringInSpecificDayOdd"
    Public Const gcspUpdateSettingsAdoptedInSpecificDayOdd As String = "spUpdateSettingsAdoptedInSpecificDayOdd"

    Public Const gcspGetRowInSpecificDayEven As String = "spGetRowInSpecificDayEven"
    Public Const gcspGetBellStringInSpecificDayEven As String = "spGetBellStringInSpecificDayEven"
    Public Const gcspUpdateSettingsAdoptedInSpecificDayEven As String = "spUpdateSettingsAdoptedInSpecificDayEven"

    Public Const gcspGetSystemInfo As String = "spGetSystemInfo"
#End Region

#Region "Other Parameters"

    Public Const gcstrRingBell As String = "Ring Bell"
    Public Const gcstrStopBell As String = "Stop Bell"

    Public Const gcstrPauseBellTimetable As String = "Pause Bell Timetable"
    Public Const gcstrResumeBellTimetable As String = "Resume Bell Timetable"

    Public Const gcstrPauseDrillSchedule As String = "Pause Drill Schedule"
    Public Const gcstrResumeDrillSchedule As String = "Resume Drill Schedule"


    Public Const gcstrFireAlarmApplied As String = "* Fire alarm applied"
    Public Const gcstrLockdownAlarmApplied As String = "* Lockdown alarm applied"
    Public Const gcstrAllClearApplied As String = "All-Clear applied"
#End Region

#Region "Database Table field names"

    ''' <summary>
    ''' These column names are used to read fields from rows of the tables above, so they must match
    ''' the database schema exactly.
    ''' </summary>
    Public Const gcstrDayNo As String = "Day_No"
    Public Const gcstrBellPointer As String = "Bell_Pointer"
    Public Const gcstrBelldate As String = "Bell_Date"
    Public Const gcstrBellSettings As String = "Bell_Settings"
    Public Const gcstrSettingsAdopted As String = "Settings_Adopted"
#End Region

#Region "Database stored procedure parameter names"

    ''' <summary>
    ''' These parameter names are passed to the stored procedures and must match the names the
    ''' procedures declare.
    ''' </summary>
    Public Const gcstrInDayNo As String = "inDayNo"
    Public Const gcstrInYearNo As String = "inYearNo"
    Public Const gcstrInSettingsAdopted As String = "inSettingsAdopted"
    Public Const gcstrInUpdateDate As String = "inUpdateDate"
#End Region

#Region "Database Table Setting columnNo Consts"

    ''' <summary>
    ''' The pointer, bell string and adopted columns sit at consecutive positions 5, 6 and 7. These
    ''' positions must agree with the column order of the table rows.
    ''' </summary>
    Public Const gcintBellPointerColumnNo As Integer = 5
    Public Const gcintBellStringColumnNo As Integer = 6
    Public Const gcintBellAdoptedColumnNo As Integer = 7
#End Region
    '=============================================================================================================================
    '                                                       USB Relay CONSTANTS
    '=============================================================================================================================

    Public Const WM_COPYDATA As Integer = &H4A
    ''' <summary>
    ''' WM_USER (&amp;H400 = 1024) is the Windows base for application-defined messages. The two
    ''' EasyUSB messages are therefore 1124 and 1125, which keeps them clear of system messages
    ''' below WM_USER.
    ''' </summary>
    Public Const WM_USER As Integer = &H400
    Public Const WM_EASYUSB_INT As Integer = WM_USER + 100
    Public Const WM_EASYUSB_DEVICE_DETECT As Integer = WM_USER + 101
    Public Const INVALID_HANDLE_VALUE As Integer = -1

    ''' <summary>
    ''' The Plug_In and Plug_Out names alias the arrival and removal codes 3 and 0.
    ''' gcintRelayDeviceArrival and gcintRelayDeviceRemoval repeat the same values, so a comparison
    ''' against any of these names gives the same result.
    ''' </summary>
    Public Const EasyUSB_DEVICE_ARRIVAL As Integer = 3 ' Device Arrival
    Public Const USB_Relay_Plug_In As Integer = EasyUSB_DEVICE_ARRIVAL
    Public Const EasyUSB_DEVICE_REMOVE As Integer = 0 ' Device Removal
    Public Const USB_Relay_Plug_Out As Integer = EasyUSB_DEVICE_REMOVE

    '=============================================================================================================================
    '                                                       Status Report Return values
    '=============================================================================================================================

    'lngNull below will hold the value -1
    Public Const gclngNull As Long = -1

    ''' <summary>
    ''' These are status report codes 17 to 20, and each names one reason an operation could not
    ''' proceed.
    ''' </summary>
    Public Const gcintOperationIsStandby As Integer = 17
    Public Const gcintNoDatabaseConnection As Integer = 18
    Public Const gcintNoBellDeviceConnection As Integer = 19
    Public Const gcintUpdateBellSettingsFailed As Integer = 20


#Region "Virtual Lights Path and Color declaration"
    ''' <summary>
    ''' The path ends in a backslash, so a light file name can be concatenated directly, e.g.
    ''' gcstrTraficLightImagePath &amp; gcstrRedLightFileName.
    ''' </summary>
    Public Const gcstrTraficLightImagePath As String = "C:\School-Bell-System-package\Images\"
    Public Const gcstrRedLightFileName As String = "Red_Light_vtl.bmp"
    Public Const gcstrGreenLightFileName As String = "Green_Light_vtl.bmp"
    Public Const gcstrYellowLightFileName As String = "Yellow_Light_vtl.bmp"

    'Arguement values for setting Red, Yellow, and Green lights to specific colors.
    Public Const gcintRed As Integer = 1
    Public Const gcintYellow As Integer = 2
    Public Const gcintGreen As Integer = 3

#End Region


    '#########  ABOVE ARE FOR FUTURE USE #################################################################

    '############### RUNNING ARE CURRENTLY USED ONES #############################################################

#Region "LED RELAY CONSTANTS"

    Public Const gcintLedD7 As Integer = 6
    Public Const gcintLedD8 As Integer = 7

    Public Const gcintRelayDeviceArrival As Integer = 3 ' Device Arrival
    Public Const gcintRelayDeviceRemoval As Integer = 0 ' Device Removal

    Public Const gcintEVT_CHECK_KEY As Integer = 256

#End Region

#Region "Frequently used Valuables"
    'global.
    Public Const gcintNULL As Integer = 0
    Public Const gcintZeor As Integer = 0
    Public Const gcintDelaySec As Integer = 1
    Public Const gcintNegativeOne As Integer = -1
    Public Const gcint60 As Integer = 60
    Public Const gcint50 As Integer = 50

    Public Const gcint1K As Integer = 1000
    Public Const gcint3K6 As Integer = 3600
    Public Const gcint50K As Integer = 50000
    ''' <summary>
    ''' This is computed as 1000 * 60 = 60000, the same value as gclng60KMilliseconds but typed
    ''' Integer rather than Long.
    ''' </summary>
    Public Const gcint60K As Integer = 1000 * 60
    Public Const gclng60KMilliseconds As Long = 60000
    Public Const gcintCrossLastSec As Integer = 1
    ''' <summary>
    ''' Both time strings start with a space so they can be appended straight onto a date-only
    ''' string. For example, a day's date text &amp; gcstrDayLastSec names that day's final second.
    ''' </summary>
    Public Const gcstrDayLastSec As String = " 11:59:59 PM"
    Public Const gcstrSecondUpdateTime As String = " 7:58:00 AM"


#End Region

#Region "Timer Values"
    ''' <summary>
    ''' These are the waits used around checking whether the relay is plugged in. The wait after the
    ''' check is five times the wait before it.
    ''' </summary>
    Public Const gcintBeforeRelayPluginChecking As Integer = 10000
    Public Const gcintAfterRelayPluginChecking As Integer = 50000
    Public Const gcint4K As Integer = 4000 'this is the time to wait for delay alert message auto close.
    Public Const gcint5K As Integer = 5000
    Public Const gcint9K As Integer = 9000
    Public Const gcint10K As Integer = 10000
    Public Const gcint20K As Integer = 20000
    Public Const gcint120K As Integer = 120000

    ''' <summary>
    ''' Unlike the thousands-scaled values above, these two hold 10 and 5 directly, matching the
    ''' second counts their names give.
    ''' </summary>
    Public Const gcint10SecIntervalForResumeTimetable As Integer = 10
    Public Const gcint5SecIntervalForResumeTimetable As Integer = 5
#End Region

#Region "Bell Text Constants"
    ''' <summary>
    ''' The X-prefixed texts differ from the plain ones only by the leading "X ", so the two states
    ''' can be told apart by that prefix.
    ''' </summary>
    Public Const gcstrFireText As String = "Fire"
    Public Const gcstrX_FireText As String = "X Fire"
    Public Const gcstrLockdownText As String = "Lockdown"
    Public Const gcstrX_LockdownText As String = "X Lockdown"

#End Region

#Region "Audio Checking Result Value"
    ''' <summary>
    ''' These are audio check results, where 0 means ready and 1 to 5 each name one missing item.
    ''' Code 4 reports fire and lockdown audio both missing as one value, rather than as 2 and 3
    ''' together.
    ''' </summary>
    Public Const gintAudioReady As Integer = 0
    Public Const gintNoAudioFolder As Integer = 1
    Public Const gintNoFireAlarmAudio As Integer = 2
    Public Const gintNoLockdownAudio As Integer = 3
    Public Const gintNoFireAndLockdownAudio As Integer = 4
    Public Const gintNoAudioRington As Integer = 5
#End Region


End Module
