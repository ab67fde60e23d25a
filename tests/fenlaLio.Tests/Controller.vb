Imports System.Reflection
Imports System.Threading
Imports fenlaLio
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The main window started just behind the licence check, the way the Load handler goes on after
''' ValidateLicenseAndActivation, in an install folder of its own. It answers the message boxes and
''' login dialogs that the controller shows, in the order given to Answer.
''' </summary>
Public Class Controller
    Implements IDisposable

    Const AllMembers As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    Public ReadOnly Form As Global.fenlaLio.fenlaLio
    Public ReadOnly Root As String
    ''' <summary>Texts of the message boxes shown, in order.</summary>
    Public ReadOnly Seen As New List(Of String)
    ''' <summary>How many times a login dialog was answered.</summary>
    Public Logins As Integer
    ''' <summary>What the media-player stand-in wrote.</summary>
    Public ReadOnly Output As New StringWriter
    Private ReadOnly Replies As New Queue(Of String)
    Private ReadOnly Answered As New HashSet(Of Form)
    Private WithEvents Answerer As New System.Windows.Forms.Timer With {.Interval = 50}
    Private LastLogin As Form, SeenAtLastLogin As Integer

    Private ReadOnly blnFromStart As Boolean

    ''' <summary>
    ''' Behind the licence check by default; with blnFromStart the window is shown with its own Load
    ''' handler, in the program's start-up folder, as the program starts.
    ''' </summary>
    Public Sub New(Optional ByVal blnFromStart As Boolean = False)
        Me.blnFromStart = blnFromStart
        Console.SetOut(Output)
        Answerer.Start()
        Form = New Global.fenlaLio.fenlaLio()
        If blnFromStart Then
            Root = Application.StartupPath
            Form.Show()
            Return
        End If

        Root = Path.Combine(Path.GetTempPath(), "ibell-" & Guid.NewGuid().ToString("N"))
        Dim strBin As String = AppDomain.CurrentDomain.BaseDirectory
        For Each strFolder In {"Audio Files", "Image Files"}
            Directory.CreateDirectory(Path.Combine(Root, strFolder))
            For Each strFile In Directory.GetFiles(Path.Combine(strBin, strFolder))
                File.Copy(strFile, Path.Combine(Root, strFolder, Path.GetFileName(strFile)))
            Next
        Next
        GetType(Global.fenlaLio.fenlaLio).GetEvent("Load").RemoveEventHandler(Form, [Delegate].CreateDelegate(GetType(EventHandler), Form, "fenlaLioPlus_Load"))
        ' What the Load handler sets before the licence check.
        [Set]("str_iBellRoot", Root)
        [Set]("strTrafficLightImageFolderPath", Root & "\Image Files")
        [Set]("intOperationStatus", -1)
        [Set]("objLog", New clsMessageLog(Root))
        [Set]("objSystemInfo", New clsSystemInfo(Root))
        Form.Show()
        Pump(100)
    End Sub

    ''' <summary>
    ''' A controller started behind the licence check on a database with the given rows.
    ''' </summary>
    Public Shared Function Started(ParamArray statements()() As Object) As Controller
        Dim c As New Controller()
        MakeDatabase(c.Root, statements)
        c.Start()
        Return c
    End Function

    ''' <summary>
    ''' Makes Database\iBellPlusDB.accdb under the folder from the shipped schema, then runs the
    ''' test's own statements on it, each with its values as parameters ?1, ?2, ...
    ''' </summary>
    Public Shared Sub MakeDatabase(ByVal strFolder As String, ParamArray statements()() As Object)
        Directory.CreateDirectory(Path.Combine(strFolder, "Database"))
        Dim strFile As String = Path.Combine(strFolder, "Database", "iBellPlusDB.accdb")
        File.Delete(strFile)
        RunSql(strFile, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", "iBellPlusDB.sql")))
        For Each statement In statements
            RunSql(strFile, CStr(statement(0)), statement.Skip(1).ToArray())
        Next
    End Sub

    ''' <summary>Rows of the Alarm table: bell and audio patterns of each alarm.</summary>
    Public Shared ReadOnly Alarms() As Object = {"INSERT INTO Alarm (Alarm_Name, IsBell_Alarm, Alarm_Pattern) VALUES " &
        "('Fire', 1, '1+1|#2'), ('Lockdown', 1, '1+1|#2'), ('All Clear', 1, '1+0|#1'), ('Earthquake', 1, '1+1|#1'), " &
        "('Fire', 0, 'Fire-Alarm.wav|#2'), ('Lockdown', 0, 'Lockdown-Alarm.wav|#1'), ('All Clear', 0, 'BellRingtone.wav|#1'), ('Evacuate', 0, 'Fire-Alarm.wav|#1')"}
    ''' <summary>Rows of the UserAccount table: a teacher and the administrator.</summary>
    Public Shared ReadOnly Users() As Object = {"INSERT INTO UserAccount (User_Name, Pass_word, User_Type) VALUES ('Teacher', 'chalk', 2), ('Administrator', 'key', 3)"}

    ''' <summary>The SystemInfo row's devices and relay port.</summary>
    Public Shared Function Devices(ByVal intBell As Integer, ByVal intAlarm As Integer, Optional ByVal strPort As String = "/dev/ttyUSB99") As Object()
        Return {"UPDATE SystemInfo SET Bell_Device_Type = ?1, Alarm_Device_Type = ?2, Relay_Port = ?3", intBell, intAlarm, strPort}
    End Function

    ''' <summary>The timetable table of today's year: even years have their own.</summary>
    Public Shared ReadOnly DayTable As String = If(Today.Year Mod 2 = 0, "SpecificDayEven", "SpecificDayOdd")

    ''' <summary>Today's row of the year's timetable, with bells as "name@HH:mm:ss^seconds|...".</summary>
    Public Shared Function Bells(ByVal strBells As String) As Object()
        Return {"INSERT INTO " & DayTable & " (Day_No, Bell_Settings) VALUES (?1, ?2)", Today.DayOfYear, strBells}
    End Function

    ''' <summary>Today's drill row, with drills as "n^Alarm@HH:mm:ss~All Clear@HH:mm:ss|...".</summary>
    Public Shared Function Drills(ByVal blnBell As Boolean, ByVal strDrills As String) As Object()
        Return {"INSERT INTO AlarmDrills (Drill_Date, IsBell_Alarm, Drill_Settings) VALUES (?1, ?2, ?3)", Today, blnBell, "Drills|" & strDrills & "|"}
    End Function

    ''' <summary>A time of day some seconds from now, as the timetables write it.</summary>
    Public Shared Function At(ByVal intSeconds As Integer) As String
        Return Now.AddSeconds(intSeconds).ToString("HH:mm:ss")
    End Function

    Public Shared Function RunSql(ByVal strFile As String, ByVal strSql As String, ParamArray values() As Object) As Object
        Using connection As New SqliteConnection("Data Source=" & strFile)
            connection.Open()
            Dim command As SqliteCommand = connection.CreateCommand()
            command.CommandText = strSql
            For i As Integer = 0 To values.Length - 1
                command.Parameters.Add(New SqliteParameter(CStr(i + 1), values(i)))
            Next
            Return command.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Runs a statement on this controller's database.
    ''' </summary>
    Public Function Sql(ByVal strSql As String, ParamArray values() As Object) As Object
        Return RunSql(Path.Combine(Root, "Database", "iBellPlusDB.accdb"), strSql, values)
    End Function

    ''' <summary>
    ''' The Load handler's steps from the database check on, with the licence check, which the
    ''' stand-in refuses, left out: what the program runs once ValidateLicenseAndActivation passes.
    ''' </summary>
    Public Sub Start()
        Dim objSystemInfo As Object = [Get]("objSystemInfo")
        Assert.True(objSystemInfo.CheckDatabase() AndAlso objSystemInfo.RetrieveSystemData())
        [Set]("blnDatabaseIsAccessible", True)
        ' ValidateLicenseAndActivation stands here.
        Dim objData As Object = objSystemInfo.SystemData
        If objData.VerifyingUser AndAlso Not CBool([Call]("VerifyUser")) Then
            [Set]("blnControllerIsClosing", True)
            Form.Close()
            Return
        End If
        CType([Get]("spRelaySerialPort"), System.IO.Ports.SerialPort).PortName = objData.RelayPort
        [Set]("strDbConnectionString", objSystemInfo.DbConnectionString)
        [Set]("objBellSettings", New DayBellSettings)
        [Set]("dtMidnightOperationDate", Today.AddDays(-1))
        [Set]("blnTomorrowSettingsIsLoaded", False)
        [Set]("strMidnightAutoLoadingTime", " 11:59:50 PM")
        [Call]("SetupIntervalForMidnightOperationTimer")
        Ctl(Of Control)("AxWindowsMediaPlayer").Visible = False

        Dim strDevices() As String = {"Electric Bell", "Audio Speaker", "Bell & Speaker"}
        For Each strKind In {"Bell", "Alarm"}
            Dim intType As Integer = If(strKind = "Bell", objData.BellDeviceType, objData.AlarmDeviceType)
            [Set]("int" & strKind & "DeviceType", intType)
            If intType < 1 OrElse intType > 3 Then
                [Call]("logControllerMessageAndAddToStatusBox", "Unknown " & strKind.ToLower() & " device type " & intType & vbNewLine &
                       "Please ask your system administrator to check the database.")
                [Set]("blnControllerIsClosing", True)
                Form.Close()
                Return
            End If
            Ctl(Of TextBox)("txtbox" & strKind & "Device").Text = strDevices(intType - 1)
        Next
        [Set]("blnIsMobileAlarmSet", objData.SetMobileAlarm)

        If objData.BellDeviceType <> 2 Then
            If Not CBool([Call]("CheckRelayConnection")) Then
                CType([Get]("objLog"), clsMessageLog).ModelessDisplayAndLog("USB Serial Port (" & objData.RelayPort & ") for the USB relay was not found. " & vbNewLine &
                    "Please make sure the USB relay is plugged in.", "Controller Plus Log")
            End If
            StartTimer("RelayCheckingTimer", 2000)
        End If
        StartTimer("DatabaseCheckingTimer", 5000)
        [Call]("ConfigureAlarmAndDrill")
        If Now < CDate(Today & " 11:59:01 PM") Then
            [Call]("logControllerMessageAndAddToStatusBox", "Loading today's bell timetable.")
            [Call]("SetupBellTimetableAndTimer", Today)
        End If
        StartTimer("CheckUpdateTimer", 50000)
        Ctl(Of TextBox)("txtboxDate").Text = Today.ToString("D")
        StartTimer("DigitalTimer", 1000)
        [Set]("blnIsMobileAlarmServerStarted", False)
        [Set]("blnIsMobileAlarmControlSet", False)
        [Call]("ProcessMobileAlarmSetting", objData.SetMobileAlarm)
    End Sub

    Private Sub StartTimer(ByVal strName As String, ByVal intInterval As Integer)
        Timer(strName).Interval = intInterval
        Timer(strName).Start()
    End Sub

    Public Function [Get](ByVal strName As String) As Object
        Dim p As PropertyInfo = GetType(Global.fenlaLio.fenlaLio).GetProperty(strName, AllMembers)
        If p IsNot Nothing Then Return p.GetValue(Form)
        Return GetType(Global.fenlaLio.fenlaLio).GetField(strName, AllMembers).GetValue(Form)
    End Function

    Public Sub [Set](ByVal strName As String, ByVal objValue As Object)
        GetType(Global.fenlaLio.fenlaLio).GetField(strName, AllMembers).SetValue(Form, objValue)
    End Sub

    Public Function [Call](ByVal strName As String, ParamArray args() As Object) As Object
        Try
            Return GetType(Global.fenlaLio.fenlaLio).GetMethod(strName, AllMembers).Invoke(Form, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Public Function Ctl(Of T As Control)(ByVal strName As String) As T
        Return CType([Get](strName), T)
    End Function

    Public Function Timer(ByVal strName As String) As System.Windows.Forms.Timer
        Return CType([Get](strName), System.Windows.Forms.Timer)
    End Function

    ''' <summary>The colour of the traffic light.</summary>
    Public Function Light() As System.Drawing.Color
        Return CType(Ctl(Of PictureBox)("pctrboxIndictorRGY").Image, System.Drawing.Bitmap).GetPixel(5, 5)
    End Function

    Public Function Status() As String
        Return String.Join(vbLf, Ctl(Of ListBox)("lstboxStatus").Items.Cast(Of Object))
    End Function

    Public Function LastStatus() As String
        Return Ctl(Of ListBox)("lstboxStatus").Items.Cast(Of String).Last(Function(s) Not s.StartsWith("-----"))
    End Function

    Public Function Log(Optional ByVal strLog As String = "Controller Plus Log") As String
        Dim strFolder As String = Path.Combine(Root, "Log Files", strLog)
        Return String.Join(vbLf, Directory.GetFiles(strFolder).Select(Function(f) File.ReadAllText(f)))
    End Function

    ''' <summary>
    ''' Replies for the next dialogs: "Yes", "No" or "OK" for a message box; "user/password" or
    ''' "Cancel" for a login dialog. A message box with no reply waiting gets OK, else No.
    ''' </summary>
    Public Sub Answer(ParamArray strReplies() As String)
        For Each s In strReplies
            Replies.Enqueue(s)
        Next
    End Sub

    Private Sub Answerer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Answerer.Tick
        Dim f As Form = Application.OpenForms.Cast(Of Form).LastOrDefault()
        If f Is Nothing OrElse Not f.Visible Then Return
        If f.GetType().Name = "MessageBoxForm" AndAlso Answered.Add(f) Then
            Seen.Add(CStr(f.GetType().GetField("msgbox_text", AllMembers).GetValue(f)))
            Dim buttons = CType(f.GetType().GetField("buttons", AllMembers).GetValue(f), Button()).Where(Function(b) b IsNot Nothing).ToList()
            Dim strWant As String = If(Replies.Count > 0 AndAlso buttons.Any(Function(b) b.Text.Replace("&", "") = Replies.Peek()), Replies.Dequeue(), If(buttons.Any(Function(b) b.Text = "OK"), "OK", "No"))
            Click(buttons.First(Function(b) b.Text.Replace("&", "") = strWant))
        ElseIf TypeOf f Is fclsLoginControllerPlus AndAlso (f IsNot LastLogin OrElse Seen.Count > SeenAtLastLogin) Then
            LastLogin = f
            Logins += 1
            SeenAtLastLogin = Seen.Count
            Dim strReply As String = If(Replies.Count > 0, Replies.Dequeue(), "Cancel")
            Dim controls = f.Controls.Cast(Of Control).ToDictionary(Function(c) c.Name)
            If strReply.Contains("/") Then
                controls("txtboxUsername").Text = strReply.Split("/"c)(0)
                controls("txtboxPassword").Text = strReply.Split("/"c)(1)
                Click(controls("btnLogin"))
            Else
                Click(controls("btnCancel"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clicks once this tick is over: a click that opens another dialog must not run inside the
    ''' tick, or the timer cannot tick again to answer it.
    ''' </summary>
    Private Shared Sub Click(ByVal btn As Control)
        btn.BeginInvoke(New MethodInvoker(AddressOf CType(btn, Button).PerformClick))
    End Sub

    ''' <summary>
    ''' Runs the window's messages and timers for a while.
    ''' </summary>
    Public Shared Sub Pump(ByVal intMilliseconds As Integer)
        Dim dtEnd As Date = Now.AddMilliseconds(intMilliseconds)
        Do
            Application.DoEvents()
            Thread.Sleep(10)
        Loop While Now < dtEnd
    End Sub

    ''' <summary>
    ''' Runs the window's messages and timers until the condition holds, or the time is up.
    ''' </summary>
    Public Shared Function PumpUntil(ByVal condition As Func(Of Boolean), Optional ByVal intMilliseconds As Integer = 15000) As Boolean
        Dim dtEnd As Date = Now.AddMilliseconds(intMilliseconds)
        Do Until condition()
            If Now > dtEnd Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Answerer.Stop()
        If Not Form.IsDisposed Then
            [Set]("blnControllerIsClosing", True)
            [Call]("StopAllTimersAndAudioPlayersForCloseController")
            CType([Get]("iBellControllerIcon"), NotifyIcon).Dispose()
            Form.Close()
            Form.Dispose()
        End If
        Console.SetOut(New StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True})
        For Each strFolder In If(blnFromStart, {Path.Combine(Root, "Database"), Path.Combine(Root, "Log Files")}, {Root})
            If Directory.Exists(strFolder) Then Directory.Delete(strFolder, True)
        Next
    End Sub
End Class
