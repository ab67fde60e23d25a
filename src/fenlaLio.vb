#Region " Library Declaration "
Imports iBell_Plus_Lib
Imports iBell_Plus_Lib.clsGeneral
Imports iBell_Plus_Lib.clsTimetable
Imports iBell_Plus_Lib.clsDBConnectionMSAccess
Imports iBell_Plus_Lib.clsDrillSchedule
Imports System.IO.Directory
Imports iBell_Plus_Lib.clsLicenseAndActivation
Imports iBell_Plus_Lib.clsUserAccessControl
Imports iBell_Plus_Lib.clsCommonStatic
Imports iBell_Plus_Lib.TomorrowSchedule
Imports iBell_Plus_Lib.DayBellSettings
Imports iBell_Plus_Lib.AlarmBellSettings
Imports iBell_Plus_Lib.AlarmAudioSettings
Imports iBell_Plus_Lib.DayDrillSettings
Imports iBell_Plus_Lib.clsMailBox.clsBox
Imports iBell_Plus_Lib.clsMailBox.MessageGroup
Imports iBell_Plus_Lib.clsMailBox.CommandMessage
Imports iBell_Plus_Lib.clsUserAccessControl.User
Imports System.Management
#End Region

#Region " Main Form "
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class fenlaLio
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are released only when disposing is True, meaning the call came from Dispose
        ' rather than from finalization; during finalization the managed components may already be
        ' collected, so they are not touched.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base call runs on both paths, so the underlying form always releases its window
        ' handle and its own resources, even when there is no component container.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declaring these fields WithEvents lets any method marked Handles on them receive their
    ''' events; assigning a new object to the field moves those handlers to the new instance.
    ''' </summary>
    Friend WithEvents RelayCheckingTimer As System.Windows.Forms.Timer
    Friend WithEvents MidnightOperationTimer As System.Windows.Forms.Timer
    Friend WithEvents BellSchedulingTimer As System.Windows.Forms.Timer
    Friend WithEvents BellRingDurationTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' The list holds the library's User objects and stays Nothing until something assigns it.
    ''' </summary>
    Private ltUserList As List(Of iBell_Plus_Lib.User)
    ''' <summary>
    ''' The serial port is a WithEvents field, so its DataReceived and ErrorReceived events can be
    ''' handled on this form; those events are raised on a thread-pool thread, not the UI thread.
    ''' </summary>
    Friend WithEvents spRelaySerialPort As System.IO.Ports.SerialPort
    ''' <summary>
    ''' This is an ActiveX media player control hosted on the form, so its lifetime is tied to the
    ''' form's components.
    ''' </summary>
    Friend WithEvents AxWindowsMediaPlayer As AxWMPLib.AxWindowsMediaPlayer
    Friend WithEvents PlayRingToneTimer As System.Windows.Forms.Timer
    Friend WithEvents DatabaseCheckingTimer As System.Windows.Forms.Timer
    Friend WithEvents ResumeTimetableTimer As System.Windows.Forms.Timer
    Friend WithEvents CheckUpdateTimer As System.Windows.Forms.Timer
    Friend WithEvents lblCurrentTime As System.Windows.Forms.Label
    Friend WithEvents txtboxTime As System.Windows.Forms.TextBox
    Friend WithEvents txtboxDate As System.Windows.Forms.TextBox
    Friend WithEvents DigitalTimer As System.Windows.Forms.Timer
    Friend WithEvents pctboxLogo As System.Windows.Forms.PictureBox
    Friend WithEvents pctboxWindowName As System.Windows.Forms.PictureBox
    Friend WithEvents lblLicenseStatement As System.Windows.Forms.Label
    Friend WithEvents grpboxAlarmOptions As System.Windows.Forms.GroupBox
    Friend WithEvents btnStartAlarm As System.Windows.Forms.Button
    Friend WithEvents lstboxAlarmNames As System.Windows.Forms.ListBox
    Friend WithEvents lblSelectOtherAlarm As System.Windows.Forms.Label
    Friend WithEvents DrillSchedulingTimer As System.Windows.Forms.Timer
    Friend WithEvents btnClearAlarm As System.Windows.Forms.Button
    Friend WithEvents btnLockdown As System.Windows.Forms.Button
    Friend WithEvents txtboxWarningOnAlarmAndDrill As System.Windows.Forms.TextBox
    Friend WithEvents btnPauseOrResumeDrillSchedule As System.Windows.Forms.Button
    Friend WithEvents ResumeDrillScheduleTimer As System.Windows.Forms.Timer
    Friend WithEvents TcpClientConnectingTimer As System.Windows.Forms.Timer
    Friend WithEvents lblAlarmDevice As System.Windows.Forms.Label
    Friend WithEvents txtboxAlarmDevice As System.Windows.Forms.TextBox
    Friend WithEvents bgwWorkerOnServer As System.ComponentModel.BackgroundWorker
    Friend WithEvents txtboxBellDevice As System.Windows.Forms.TextBox
    Friend WithEvents lblBellDevice As System.Windows.Forms.Label
    Friend WithEvents txtboxMobileAlarmNote As System.Windows.Forms.TextBox
    Friend WithEvents lblMobileAlarmControl As System.Windows.Forms.Label
    Friend WithEvents lblSchoolName As System.Windows.Forms.Label
    Friend WithEvents lblAlarmWarning As System.Windows.Forms.Label
    ''' <summary>
    ''' The following terminating message 
    ''' constant is used MANY times. Hence, it is decided to 
    ''' give it a constant.
    ''' </summary>
    Private Const strMsgTerminating As String = "iBell Controller Plus is exiting."

    ''' <summary>
    ''' The form's run state is kept in plain instance fields. Boolean fields start as False,
    ''' numbers as 0, and object references as Nothing until they are assigned.
    ''' </summary>
    Private blnIsMobileAlarmServerStarted As Boolean
    Private str_iBellRoot As String
    Private strTrafficLightImageFolderPath As String
    Private objLog As clsMessageLog
    Private fntLicenseStatement As Font
    Private objLicenseAndActivationInfo As iBell_Plus_Lib.LicenseAndActivationInfo
    Private fnt As Font
    Private objSystemInfo As clsSystemInfo
    Private intBellDeviceType As Integer
    Private intAlarmDeviceType As Integer
    ''' <summary>
    ''' This is Shared, so one connection string serves every instance of this form rather than one
    ''' per window.
    ''' </summary>
    Private Shared strDbConnectionString As String
    ''' <summary>
    ''' This holds a position used alongside objBellSettings. As an Integer it starts at 0, which is
    ''' the first index of a zero-based list.
    ''' </summary>
    Private intBellPointer As Integer
    Private objBellSettings As DayBellSettings
    ''' <summary>
    ''' Durations are held as Long millisecond counts. Timer.Interval takes an Integer, so a value
    ''' above Integer.MaxValue cannot be assigned there directly.
    ''' </summary>
    Private lngBellRingMilliSeconds As Long
    Private blnRelayIsConnected As Boolean
    Private blnDatabaseIsAccessible As Boolean
    Private blnAlarmAudioIsAccessible As Boolean
    Private blnRingtonAudioIsAccessible As Boolean
    Private blnBellTimetableIsPaused As Boolean
    Private blnDrillScheduleIsPaused As Boolean
    Private intOperationStatus As Integer
    Private blnControllerIsClosing As Boolean
    Private blnTerminateBeforeOpen As Boolean
    Private blnIsMobileAllClearRequest As Boolean
    Private blnIsMobileAlarmUser As Boolean

    Private ltBellAlarmNamePattern As List(Of BellAlarmNamePattern)
    Private ltAlarmAudioSettings As List(Of AlarmAudioSettings)
    Private blnFireAlarmIsSetup As Boolean
    Private blnLockdownAlarmIsSetup As Boolean
    Private blnAllClearIsSetup As Boolean
    Private objAlarmBellSettings As AlarmBellSettings
    Private objAlarmAudioSettings As AlarmAudioSettings
    Private objDayDrillSettings As DayDrillSettings
    Private lngDrillRingMilliSeconds As Long
    Private ltBellAlarmNames As List(Of String)
    Private ltAudioAlarmNames As List(Of String)
    Private blnAlarmIsRunning As Boolean
    Private blnDrillIsRunning As Boolean
    Private blnAllClearIsRunning As Boolean
    Private intUpdateRequestIndicator As Integer

    ''' <summary>
    ''' This is Shared like the connection string, so the flag is seen by all instances and by
    ''' Shared members.
    ''' </summary>
    Private Shared blnIsMobileAlarmControlSet As Boolean

    Private dtSystemStartDate As Date
    Private dtSystemEndDate As Date
    Private strMidnightAutoLoadingTime As String
    Private dtMidnightOperationDate As Date
    Private intDatabaseCheckingInterval As Integer
    Private blnTomorrowSettingsIsLoaded As Boolean
    ''' <summary>
    ''' A ReadOnlyCollection cannot be added to or removed from through this reference, so the list
    ''' of port names is replaced as a whole rather than edited.
    ''' </summary>
    Private objAvailableSerialPorts As Collections.ObjectModel.ReadOnlyCollection(Of String)
    Private blnIsMobileAlarmSet As Boolean

#End Region

#Region "WM Events"
    ''' <summary>
    ''' These are the standard Windows device-change message and event codes. WM_DEVICECHANGE is
    ''' 537, which is 0x0219; DBT_DEVICEARRIVAL is 32768, which is 0x8000; DBT_DEVICEREMOVECOMPLETE
    ''' is 32772, which is 0x8004. They are compared against the message and wParam values in window
    ''' messages.
    ''' </summary>
    Public Const WM_DEVICECHANGE As Integer = 537
    Public Const DBT_DEVICEARRIVAL As Integer = 32768
    Public Const DBT_CONFIGCHANGECANCELED As Integer = 25
    Public Const DBT_CONFIGCHANGED As Integer = 24
    Public Const DBT_CUSTOMEVENT As Integer = 32774
    Public Const DBT_DEVICEQUERYREMOVE As Integer = 32769
    Public Const DBT_DEVICEQUERYREMOVEFAILED As Integer = 32770
    Public Const DBT_DEVICEREMOVECOMPLETE As Integer = 32772
    Public Const DBT_DEVICEREMOVEPENDING As Integer = 32771
    Public Const DBT_DEVICETYPESPECIFIC As Integer = 32773
    Public Const DBT_DEVNODES_CHANGED As Integer = 7
    Public Const DBT_QUERYCHANGECONFIG As Integer = 23
    Public Const DBT_USERDEFINED As Integer = 65535
#End Region

#Region "iBell Alarm Server"
    ''' <summary>
    ''' The start and stop notes share the "&gt;&gt; " prefix, so they stand out as status lines in
    ''' any text they are written to.
    ''' </summary>
    Private Const strcstStartServerNote As String = ">> Mobile Alarm Server started..."
    Private Const strcstStopServerNote As String = ">> Mobile Alarm Server stopped..."
    Private Const strcstIP As String = "127.0.0.1"
    Private Const intcstPort As Integer = 1954
    ''' <summary>
    ''' The network stream is held at form level, so one stream is shared by any code on this form
    ''' that reads or writes the socket connection.
    ''' </summary>
    Private ntwkStream As System.Net.Sockets.NetworkStream
#Region " Client ID "
    ''' <summary>
    ''' The constant ID is to identify which client is downloading data 
    ''' from the server. If this ID is not same as the client ID, 
    ''' the downloading is disallowed.
    ''' </summary>
    Private Const strcst_ControllerID As String = "CONTROLLER_ID_PLACEHOLDER"
    ''' <summary>
    ''' The server ID goes into the third field of the server-side messages built below, such as
    ''' strcstInvalidRequest and strcstExceedLoginLimit, while the controller ID goes into Register
    ''' and Logout.
    ''' </summary>
    Private Const strcst_ServerID As String = "SERVER_ID_PLACEHOLDER"
#End Region

#Region "Client Administration  "

    ''' <summary>
    ''' This has the same value as cstintTimeoutLimit, but the two are separate constants, so
    ''' changing one does not change the other.
    ''' </summary>
    Protected Const intcstMaxConnectionTime As Integer = 180
    ''' <summary>
    ''' The numeric default has a text twin, strcstDefaultMaxUserLogin ("3"), which is what gets
    ''' embedded in strcstRegisterRequest. The two must hold the same number to agree.
    ''' </summary>
    Protected Const intcstDefaultMaxUserLogin As Integer = 3

    ''' <summary>
    ''' These words are the message-type tags that form the first pipe-separated field of a message.
    ''' </summary>
    Protected Const strcstInfo As String = "Info"
    Protected Const strcstAlarmLogin As String = "Login"
    Protected Const strcstAlarmOption As String = "AlarmOption"
    Protected Const strcstVerification As String = "Verification"
    Protected Const strcstReply As String = "Reply"

    ''' <summary>
    ''' Login outcomes are coded as three integers: -1 for bad credentials, 0 for a valid user
    ''' without alarm permission, and 1 for success.
    ''' </summary>
    Protected Const intcstLoginFailed As Integer = -1
    Protected Const intcstNoPermission As Integer = 0
    Protected Const intcstLoginSucceeded As Integer = 1

    Protected Const strcstAlarmLoginVerified As String = "Verified"
    Protected Const strcstIncorrectLoginInfo As String = "Incorrect username or password."
    Protected Const strcstNoAlarmPermission As String = "You have no permission to run alarm."
    Protected Const strcstInvalidData As String = "Invalid input data."
    Protected Const strcstDefaultMaxUserLogin As String = "3"

    ''' <summary>
    ''' Messages take the form Type|Text|Id and end in "$". The "&amp;" separates the login fields
    ''' inside a single field.
    ''' </summary>
    Protected Const strcstDollar As String = "$"
    Protected Const strcstLoginDelimiter As String = "&"
    ''' <summary>
    ''' Because every part is a constant, VB folds this at compile time into "Register|" followed by
    ''' strcst_ControllerID, then "|3$".
    ''' </summary>
    Protected Const strcstRegisterRequest As String = "Register" & "|" & _
                                                                      strcst_ControllerID & _
                                                                      "|" & _
                                                                      strcstDefaultMaxUserLogin & strcstDollar
    ''' <summary>
    ''' This has the same layout as Register, but the last field is "0", giving
    ''' "Logout|&lt;controller id&gt;|0$".
    ''' </summary>
    Protected Const strcstLogout As String = "Logout" & "|" & _
                                                               strcst_ControllerID & _
                                                               "|" & _
                                                               "0" & strcstDollar

    ''' <summary>
    ''' The prefixes already end in the field separator, so anything appended to them starts the
    ''' second field.
    ''' </summary>
    Protected Const strcstVerificationPrefix As String = "Verification" & "|"
    Protected Const strcstReplyPrefix As String = "Reply" & "|"


    ''' <summary>
    ''' These bare words carry no separator. strcstLogin and strcstLoginVerified hold the same text
    ''' as strcstAlarmLogin and strcstAlarmLoginVerified.
    ''' </summary>
    Protected Const strcstLogoutText As String = "Logout"
    Protected Const strcstLogin As String = "Login"
    Protected Const strcstRegisterRequestText As String = "Register"
    Protected Const strcstLoginVerified As String = "Verified"

    Protected Const strcstInfoPrefix As String = "Info" & "|"

#Region " Client Administration Warning "
    ''' <summary>
    ''' This text is reused inside strcstInfoUnauthorisedConnection, so editing it changes both the
    ''' plain warning and the framed Info message.
    ''' </summary>
    Protected Const strcstUnauthorisedConnection As String = "Unauthorised connection."

    ''' <summary>
    ''' The first part of strcstInfoEmptyUsernameOrPassword specifies 
    ''' the type of information.
    ''' The second part is the reason.
    ''' The third is the user id. Membership of a user only starts 
    ''' when the user is verified.
    ''' </summary>
    Protected Const strcstInfoEmptyUsernameOrPassword As String = strcstInfoPrefix & _
                                                            "Empty username or password is invalid." & "|" & _
                                                            "0" & strcstDollar
    ''' <summary>
    ''' This builds to "Info|Unauthorised connection.|0$", using id 0 because, as noted above,
    ''' membership only starts after verification.
    ''' </summary>
    Protected Const strcstInfoUnauthorisedConnection As String = strcstInfoPrefix & _
                                                     strcstUnauthorisedConnection & "|" & _
                                                     "0" & strcstDollar
#End Region

    ''' <summary>
    ''' Each of the three plain texts is wrapped into a framed Info message with id 0. For example,
    ''' the timeout message becomes "Info|Session timeout.|0$".
    ''' </summary>
    Protected Const strcstTimeoutInfo As String = "Session timeout."
    Protected Const strcstLogoutInfo As String = "Session ended."
    Protected Const strcstStopServerInfo As String = "Alarm server was stopped."
    Protected Const strcstConnectionTimeout As String = strcstInfoPrefix & _
                                                         strcstTimeoutInfo & "|" & _
                                                         "0" & strcstDollar
    Protected Const strcstInfoSessionEnded As String = strcstInfoPrefix & _
                                                        strcstLogoutInfo & "|" & _
                                                        "0" & strcstDollar
    Protected Const strcstInfoServerStopped As String = strcstInfoPrefix & _
                                                        strcstStopServerInfo & "|" & _
                                                        "0" & strcstDollar
#End Region

    ''' <summary>
    ''' Unlike the Info messages above, which use "0" in the last field, these two put the server ID
    ''' there.
    ''' </summary>
    Protected Const strcstInvalidRequest As String = strcstInfoPrefix & _
                                                   "Invalid request" & "|" & _
                                                   strcst_ServerID & strcstDollar
    Protected Const strcstExceedLoginLimit As String = strcstInfoPrefix & _
                                                   "Login limit exceeded." & "|" & _
                                                   strcst_ServerID & strcstDollar
    ''' <summary>
    ''' The Shared data store is one object for the whole application domain, shared by every form
    ''' instance.
    ''' </summary>
    Private Shared dsData As DataStore
#Region " Timeout "
    ''' <summary>
    ''' The timeout limit has the same value, 180, as intcstMaxConnectionTime.
    ''' </summary>
    Private Const cstintTimeoutLimit As Integer = 180
#End Region

#End Region

    ''' <summary>
    ''' This form-level array keeps the result of the latest split until it is overwritten, so its
    ''' contents outlive the method that filled it.
    ''' </summary>
    Private strarySplitedData() As String

End Class
#End Region
