''' <summary>
''' Exit Controller, hide and restore, the clock and the logs.
''' </summary>
Public Class WindowTests

    <Fact>
    Public Sub ExitControllerNeedsTheAdministratorThenStopsTheRelayAndCloses()
        Using relay As New Relay("/dev/ttyUSB94"), c As Controller = Controller.Started(Controller.Devices(1, 1, relay.Port), Controller.Users)
            Dim btnExit As Button = c.Ctl(Of Button)("btnExitController")

            ' Declining the confirmation ends the exit at once.
            c.Answer("No")
            btnExit.PerformClick()
            ' The teacher's login is refused as not the administrator, and Cancel at the next
            ' prompt gives up.
            c.Answer("Yes", "teacher/chalk", "Cancel")
            btnExit.PerformClick()
            Assert.Contains("This operation needs administrator to sign up.", c.Seen)
            ' Three wrong administrator passwords end in the permission refusal, while the window
            ' stays open and its update timer stays enabled.
            c.Answer("Yes", "administrator/a", "administrator/b", "administrator/c")
            btnExit.PerformClick()
            Assert.Equal("You do not have permission to exit the iBell Controller Plus program.", c.Seen.Last())
            Assert.False(c.Form.IsDisposed)
            Assert.True(CType(c.Get("CheckUpdateTimer"), System.Windows.Forms.Timer).Enabled)

            ' The right administrator login closes the window, switches the relay off and writes
            ' the log's end banner.
            c.Answer("Yes", "Administrator/key")
            btnExit.PerformClick()
            Assert.True(Controller.PumpUntil(Function() c.Form.IsDisposed))
            Assert.Equal("iBell Controller Plus is exited by Administrator.", c.Seen.Last())
            Assert.True(Controller.PumpUntil(Function() relay.Commands().Contains("relay off")))
            Assert.Contains("------ End of iBell Controller Plus ------", c.Log())
        End Using
    End Sub

    ''' <summary>
    ''' Sends an update request as the timetable editor does: WM_COPYDATA whose cbData is the code.
    ''' </summary>
    Private Shared Sub RequestUpdate(ByVal c As Controller, ByVal intCode As Integer)
        ' Three pointer-sized slots hold COPYDATASTRUCT's dwData, cbData and lpData; cbData is an
        ' Int32 written at the second slot, which leaves padding after it on 64-bit. dwData and
        ' lpData are zero, so the code in cbData is all the message carries.
        Dim ptrData As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(IntPtr.Size * 3)
        Try
            Runtime.InteropServices.Marshal.WriteIntPtr(ptrData, IntPtr.Zero)
            Runtime.InteropServices.Marshal.WriteInt32(ptrData, IntPtr.Size, intCode)
            Runtime.InteropServices.Marshal.WriteIntPtr(ptrData, IntPtr.Size * 2, IntPtr.Zero)
            ' 0x4A is WM_COPYDATA; WndProc is called directly, and Finally frees the memory
            ' whether or not the call throws.
            c.Call("WndProc", Message.Create(c.Form.Handle, &H4A, IntPtr.Zero, ptrData))
        Finally
            Runtime.InteropServices.Marshal.FreeHGlobal(ptrData)
        End Try
    End Sub

    <Fact>
    Public Sub UpdateRequestsReloadTheirDataOrWaitUntilTheTimetableResumes()
        Dim strLater As String = Controller.At(300)
        Using c As Controller = Controller.Started(Controller.Devices(2, 2), Controller.Alarms, Controller.Users, Controller.Bells("P1@" & Controller.At(240) & "^5|"))
            c.Answer("teacher/chalk")
            ' Pausing needs a login, which the queued teacher answer gives.
            c.Ctl(Of Button)("btnPauseOrResumeTimetable").PerformClick()
            ' Code 1 asks for today's bell timetable to be updated, and while it is paused the
            ' update is only postponed.
            RequestUpdate(c, 1)
            Assert.Equal("Class bell timetable is paused. Updating today's bell timetable is postponed.", c.LastStatus())
            c.Sql("UPDATE " & Controller.DayTable & " SET Bell_Settings = ?1, Settings_Adopted = 0", "P2@" & strLater & "^5|")
            ' Resuming applies the postponed update with the changed Bell_Settings, so P2 becomes
            ' the next bell.
            c.Ctl(Of Button)("btnPauseOrResumeTimetable").PerformClick()
            Assert.Equal("Today's bell timetable is updated as requested", c.LastStatus())
            Assert.Contains("Next bell time: " & CDate(strLater).ToLongTimeString(), c.Status())

            c.Sql("INSERT INTO Alarm (Alarm_Name, IsBell_Alarm, Alarm_Pattern) VALUES ('Flood', 0, 'Fire-Alarm.wav|#1')")
            ' Code 3 reloads the alarms, and the new Flood alarm appears in the alarm list.
            RequestUpdate(c, 3)
            Assert.Equal("Alarm settings are updated as requested.", c.LastStatus())
            Assert.Contains("Flood", c.Ctl(Of ListBox)("lstboxAlarmNames").Items.Cast(Of String))

            Dim drill() As Object = Controller.Drills(False, "1^Fire@" & strLater & "~All Clear@" & Controller.At(330))
            ' Drills returns the SQL followed by its parameters, which are split apart here for
            ' Sql.
            c.Sql(CStr(drill(0)), drill.Skip(1).ToArray())
            ' Code 4 reloads the drills and, since a drill lies ahead, enables the drill timer.
            RequestUpdate(c, 4)
            Assert.Equal("Drill data is updated as requested.", c.LastStatus())
            Assert.True(c.Timer("DrillSchedulingTimer").Enabled)

            c.Sql("UPDATE SystemInfo SET Bell_Device_Type = 1")
            ' Code 5 reloads SystemInfo, and device type 1 is shown as Electric Bell.
            RequestUpdate(c, 5)
            Assert.Equal("System info is updated as requested.", c.LastStatus())
            Assert.Equal("Electric Bell", c.Ctl(Of TextBox)("txtboxBellDevice").Text)
        End Using
    End Sub

    <Fact>
    Public Sub PeriodicChecksFollowTheDatabaseTheTimetableAndTheSystemData()
        Dim strLater As String = Controller.At(300)
        Using c As Controller = Controller.Started(Controller.Devices(2, 2, "/dev/ttyUSB70"), Controller.Bells("P1@" & Controller.At(240) & "^5|"))
            Dim strFile As String = Path.Combine(c.Root, "Database", "iBellPlusDB.accdb")
            ' The check reports changes: first it finds the database, then not, then again.
            File.Move(strFile, strFile & ".away")
            ' The database was moved away before the loop, so the first pass puts it back and the
            ' passes alternate from there.
            For Each blnThere In {True, False, True}
                If blnThere Then File.Move(strFile & ".away", strFile) Else File.Move(strFile, strFile & ".away")
                ' Counting the lines before each check means only status lines written after it
                ' are searched.
                Dim intLines As Integer = c.Status().Split(vbLf).Length
                ' A 100 ms interval makes the next database check run soon.
                c.Timer("DatabaseCheckingTimer").Interval = 100
                Dim strSeen As String = If(blnThere, "Database is accessible.", "* Warning: Database is Not accessible.")
                Assert.True(Controller.PumpUntil(Function() c.Status().Split(vbLf).Skip(intLines).Contains(strSeen)))
                ' When the database is accessible the light is green 0,160,0, and when it isn't
                ' the light is yellow 255,255,0.
                Assert.Equal(If(blnThere, System.Drawing.Color.FromArgb(0, 160, 0), System.Drawing.Color.FromArgb(255, 255, 0)), c.Light())
            Next
            c.Sql("UPDATE " & Controller.DayTable & " SET Bell_Settings = ?1, Settings_Adopted = 0", "P2@" & strLater & "^5|")
            c.Sql("UPDATE SystemInfo SET Bell_Device_Type = 3, Relay_Port = '/dev/ttyUSB69'")
            ' A short interval runs the update check now; it finds the new device, timetable and
            ' relay port, then sets its own interval back to 50000.
            c.Timer("CheckUpdateTimer").Interval = 100
            Assert.True(Controller.PumpUntil(Function() c.Status().Contains("The bell device was updated to Bell & Speaker")))
            Assert.Contains("Today's bell timetable is auto-updated.", c.Status())
            Assert.Contains("Next bell time: " & CDate(strLater).ToLongTimeString(), c.Status())
            Assert.Contains("The relay port name is changed to /dev/ttyUSB69", c.Status())
            Assert.Equal(50000, c.Timer("CheckUpdateTimer").Interval)
        End Using
    End Sub

    <Fact>
    Public Sub MidnightLoadsTomorrowResumesTheSchedulesThenTheLicenceCheckClosesTheController()
        Dim dtTomorrow As Date = Today.AddDays(1)
        ' Tomorrow's bells go into the even-year or odd-year table by tomorrow's year, keyed by
        ' its day of the year.
        Using c As Controller = Controller.Started(Controller.Devices(2, 2), Controller.Alarms, Controller.Users,
                {"INSERT INTO " & If(dtTomorrow.Year Mod 2 = 0, "SpecificDayEven", "SpecificDayOdd") & " (Day_No, Bell_Settings) VALUES (?1, ?2)", dtTomorrow.DayOfYear, "P1@09:00:00^5|"},
                Controller.Drills(False, "1^Fire@" & Controller.At(240) & "~All Clear@" & Controller.At(270)),
                {"INSERT INTO AlarmDrills (Drill_Date, IsBell_Alarm, Drill_Settings) VALUES (?1, 0, ?2)", dtTomorrow, "Drills|1^Fire@" & Controller.At(60) & "~All Clear@" & Controller.At(120) & "|"})
            ' Two logins, one for each pause, so that midnight has both schedules to resume.
            c.Answer("teacher/chalk", "teacher/chalk")
            c.Ctl(Of Button)("btnPauseOrResumeTimetable").PerformClick()
            c.Ctl(Of Button)("btnPauseOrResumeDrillSchedule").PerformClick()
            Dim dictStart As Dictionary(Of Integer, DateTime) = CType(c.Get("ID_ConnetionStartTime_dict"), Dictionary(Of Integer, DateTime))
            ' A session 200 s old is added so the test can see the midnight operation leave the
            ' session dictionary empty.
            dictStart(7) = Now.AddSeconds(-200)

            ' An interval of 1 makes the midnight tick run at once instead of at midnight.
            c.Timer("MidnightOperationTimer").Interval = 1
            Assert.True(Controller.PumpUntil(Function() c.Form.IsDisposed))
            ' After tomorrow is loaded, the licence check is refused and the window closes.
            Assert.Equal({"The application is closing.", "Validating license failed. The application is closing."}, c.Seen)
            Dim strLog As String = c.Log()
            Assert.Contains("Drill schedule is resumed at midnight.", strLog)
            Assert.Contains("Class bell timetable is resumed at midnight.", strLog)
            Assert.Contains("The bell timetable on " & dtTomorrow.ToShortDateString() & " is loaded.", strLog)
            Assert.Contains("The drill schedule on " & dtTomorrow.ToShortDateString() & " is loaded.", strLog)
            Assert.Empty(dictStart)
        End Using
    End Sub

    <Fact>
    Public Sub AnAlarmRunningAtMidnightPutsTheMidnightOperationOffBySeconds()
        Using c As Controller = Controller.Started(Controller.Devices(2, 2))
            c.Set("blnAlarmIsRunning", True)
            ' While an alarm runs, the tick doesn't load the next day and runs again in 1000 ms.
            c.Call("MidnightOperationTimer_Tick", Nothing, EventArgs.Empty)
            Assert.Equal(1000, c.Timer("MidnightOperationTimer").Interval)
            Assert.True(c.Timer("MidnightOperationTimer").Enabled)
            Assert.DoesNotContain("is loaded.", c.Log())
            ' The licence check, which the stand-in refuses, still closes the controller.
            Assert.True(Controller.PumpUntil(Function() c.Form.IsDisposed))
        End Using
    End Sub

    <Fact>
    Public Sub FromTwoSecondsBefore2359TheUpdateCheckWaitsTwoMinutesAndGoesOn()
        ' Local time in this process alone is moved to 23:59 by a time zone of its own, whose
        ' offset is whole minutes: early in a minute, to be done before the midnight operation.
        Dim dtUtc As Date = Date.UtcNow
        ' Waits until the UTC second is below 40, so at least 20 seconds of the local 23:59 minute
        ' remain.
        Do While dtUtc.Second >= 40
            Threading.Thread.Sleep(1000)
            dtUtc = Date.UtcNow
        Loop
        ' The offset is the time from the current UTC minute to 23:59, in seconds; at 10:30 UTC
        ' this is (1439 - 630) * 60 = 48540, which is over 12 hours, so 86400 is taken off, giving
        ' -37860, and 10:30 moved back 10 h 31 min reads 23:59.
        Dim intOffset As Integer = (23 * 60 + 59 - dtUtc.Hour * 60 - dtUtc.Minute) * 60
        If intOffset > 43200 Then intOffset -= 86400
        Dim strZone As String = Path.GetTempFileName()
        ' Writes a small TZif file whose offset from UTC is intOffset; HostToNetworkOrder stores
        ' each Int32 big-endian, as that format requires.
        Using writer As New BinaryWriter(File.Create(strZone))
            writer.Write(Text.Encoding.ASCII.GetBytes("TZif"))
            writer.Write(New Byte(15) {})
            For Each intValue In {0, 0, 0, 0, 1, 4, intOffset}
                writer.Write(Net.IPAddress.HostToNetworkOrder(intValue))
            Next
            writer.Write(New Byte() {0, 0, 84, 83, 84, 0})
        End Using
        Dim strTZ As String = Environment.GetEnvironmentVariable("TZ")
        ' Pointing TZ at the file and clearing TimeZoneInfo's cache makes local time in this
        ' process use the new offset; the Finally block restores both and deletes the file.
        Environment.SetEnvironmentVariable("TZ", strZone)
        TimeZoneInfo.ClearCachedData()
        Try
            Using c As Controller = Controller.Started(Controller.Devices(2, 2))
                c.Timer("CheckUpdateTimer").Interval = 1
                ' Close to 23:59, the update check sets its own interval to two minutes and stays
                ' enabled.
                Assert.True(Controller.PumpUntil(Function() c.Timer("CheckUpdateTimer").Interval = 2 * 60 * 1000))
                Assert.True(c.Timer("CheckUpdateTimer").Enabled)
            End Using
        Finally
            Environment.SetEnvironmentVariable("TZ", strTZ)
            TimeZoneInfo.ClearCachedData()
            File.Delete(strZone)
        End Try
    End Sub

    <Fact>
    Public Sub HideLeavesTheTrayIconWhoseDoubleClickRestoresTheWindow()
        Using c As New Controller()
            c.Ctl(Of Button)("btnHide").PerformClick()
            Assert.False(c.Form.Visible)
            Dim icon As NotifyIcon = CType(c.Get("iBellControllerIcon"), NotifyIcon)
            Assert.True(icon.Visible)
            ' NotifyIcon has no public way to raise a double click, so its protected
            ' OnMouseDoubleClick is invoked through reflection.
            GetType(NotifyIcon).GetMethod("OnMouseDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(icon, {New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0)})
            Assert.True(c.Form.Visible)
            Assert.Equal(FormWindowState.Normal, c.Form.WindowState)
        End Using
    End Sub

    <Fact>
    Public Sub TheClockAndDateShowNow()
        Using c As Controller = Controller.Started(Controller.Devices(2, 2))
            ' Pumps for 1.2 s so the clock tick has run.
            Controller.Pump(1200)
            ' The shown time is put on today's date and must fall within the last two seconds.
            Assert.InRange(Today.Add(CDate(c.Ctl(Of TextBox)("txtboxTime").Text).TimeOfDay), Now.AddSeconds(-2), Now)
            Assert.Equal(Today.ToString("D"), c.Ctl(Of TextBox)("txtboxDate").Text)
        End Using
    End Sub

    <Fact>
    Public Sub LogsGoToMonthlyFilesAndOldFilesAreRemoved()
        Dim strRoot As String = Path.Combine(Path.GetTempPath(), "ibell-log-" & Guid.NewGuid().ToString("N"))
        Try
            Dim objLog As New clsMessageLog(strRoot)
            ' The month isn't zero-padded, because the Integer is joined into the name as it
            ' stands.
            Dim strMonth As String = "-" & Today.Month & "-" & Today.Year & ".txt"
            For Each strFile In {"Controller Plus Log/ControllerPlusLog", "Alarm Log/AlarmLog", "Scheduler Plus Log/SchedulerPlusLog"}
                Assert.True(File.Exists(Path.Combine(strRoot, "Log Files", strFile & strMonth)))
            Next
            ' The entry begins with the message, followed by a space, a dash and a space.
            objLog.TraceLog("Fire alarm applied", "Alarm Log")
            Assert.StartsWith("Fire alarm applied - ", File.ReadAllText(Path.Combine(strRoot, "Log Files", "Alarm Log", "AlarmLog" & strMonth)))

            ' Two years old, in this very month: only the years between make it old.
            Dim strOld As String = Path.Combine(strRoot, "Log Files", "Alarm Log", "AlarmLog-old.txt")
            File.WriteAllText(strOld, "")
            File.SetLastWriteTime(strOld, Today.AddMonths(-24))
            Dim strYearAgo As String = Path.Combine(strRoot, "Log Files", "Alarm Log", "AlarmLog-year.txt")
            File.WriteAllText(strYearAgo, "")
            File.SetLastWriteTime(strYearAgo, Today.AddMonths(-12))
            ' Given today's date, the clean-up removes the 24-month-old file and keeps both the
            ' 12-month-old one and this month's log.
            objLog.ManageSystemLogfiles(Today)
            Assert.False(File.Exists(strOld))
            Assert.True(File.Exists(strYearAgo))
            Assert.True(File.Exists(Path.Combine(strRoot, "Log Files", "Alarm Log", "AlarmLog" & strMonth)))
        Finally
            ' Removes the temporary tree even when an assertion fails.
            Directory.Delete(strRoot, True)
        End Try
    End Sub
End Class
