''' <summary>
''' Today's bell timetable and the alarm list, read from the database.
''' </summary>
Public Class DataTests
    ''' <summary>
    ''' The year table not in use today, the opposite of Controller.DayTable: in an even year
    ''' DayTable is SpecificDayEven, so this is SpecificDayOdd.
    ''' </summary>
    Private Shared ReadOnly strOtherTable As String = If(Today.Year Mod 2 = 0, "SpecificDayOdd", "SpecificDayEven")

    <Fact>
    Public Sub TodaysRowOfTheYearsTableIsLoadedAndMarkedAdopted()
        ' Formatting to HH:mm:ss and parsing back drops the fractional seconds, so the bell time
        ' matches the whole-second form the timetable stores and can be compared with
        ' ToLongTimeString below.
        Dim dtBell As Date = CDate(Now.AddMinutes(4).ToString("HH:mm:ss"))
        ' Devices(2, 2) puts both bell and alarm on the audio speaker, so Start skips the relay
        ' check. The other table gets a row for the same day number with a bell one minute later,
        ' so a status naming dtBell shows which table was read.
        Using c As Controller = Controller.Started(Controller.Devices(2, 2), Controller.Bells("Period 1@" & dtBell.ToString("HH:mm:ss") & "^5|"),
                {"INSERT INTO " & strOtherTable & " (Day_No, Bell_Settings) VALUES (?1, ?2)", Today.DayOfYear, "Other@" & dtBell.AddMinutes(1).ToString("HH:mm:ss") & "^5|"})
            Assert.Contains("The bell timetable on " & Today.ToShortDateString & " was loaded.", c.Status())
            Assert.Contains("Next bell time: " & dtBell.ToLongTimeString() & " " & Today.ToString("d"), c.Status())
            ' Sql returns ExecuteScalar, the first column of the first row, and each table holds
            ' only the one row inserted above.
            Assert.True(CBool(c.Sql("SELECT Settings_Adopted FROM " & Controller.DayTable)))
            Assert.Equal(Today, CDate(c.Sql("SELECT Update_Date FROM " & Controller.DayTable)))
            Assert.False(CBool(c.Sql("SELECT Settings_Adopted FROM " & strOtherTable)))
            Dim tmrBell As System.Windows.Forms.Timer = CType(c.Get("BellSchedulingTimer"), System.Windows.Forms.Timer)
            Assert.True(tmrBell.Enabled)
            ' The bell is about 240 seconds away; the range leaves room for the up to one second
            ' cut from dtBell and for the time start-up took, e.g. 240000 less 9000 ms is still
            ' inside.
            Assert.InRange(tmrBell.Interval, 230000, 241000)

            ' The row changed to a day with no bells.
            c.Sql("UPDATE " & Controller.DayTable & " SET Bell_Settings = '', Settings_Adopted = 0")
            ' A row with an empty Bell_Settings still counts as found, so the call returns True,
            ' but it stops the bell timer.
            Assert.True(CBool(c.Call("SetupBellTimetableAndTimer", Today)))
            Assert.Contains("The bell timetable on " & Today.ToShortDateString & " was not set.", c.Status())
            Assert.Contains("No class bell settings on " & Today.ToString("d"), c.Status())
            Assert.False(tmrBell.Enabled)

            ' No row for today.
            c.Sql("DELETE FROM " & Controller.DayTable)
            ' With no row the call returns False, and that status line begins with "*".
            Assert.False(CBool(c.Call("SetupBellTimetableAndTimer", Today)))
            Assert.Contains("* The bell timetable on " & Today.ToShortDateString & " was not found.", c.Status())
        End Using
    End Sub

    <Fact>
    Public Sub AMalformedBellIsLoggedAndTheGoodOnesStillRing()
        Using c As Controller = Controller.Started(Controller.Devices(2, 2), Controller.Bells("P1@" & Controller.At(3) & "^2|P2@junk|"))
            Assert.True(Controller.PumpUntil(Function() c.Output.ToString().Contains("playing " & c.Root & "\Audio Files\BellRingtone.wav")))
            ' The malformed bell raises no message box; it only reaches the log.
            Assert.Empty(c.Seen)
            Assert.True(CBool(c.Get("blnDatabaseIsAccessible")))
            Assert.Contains("DayBellSettings::ProcessBellStrings() Exception: ", c.Log())
        End Using
    End Sub

    <Fact>
    Public Sub AlarmNamesAreListedByDeviceTypeAndTheirRowsMarkedAdopted()
        ' Devices(2, 1) puts alarms on the electric bell, so only the IsBell_Alarm = 1 rows should
        ' be loaded.
        Using c As Controller = Controller.Started(Controller.Devices(2, 1),
                {"INSERT INTO Alarm (Alarm_Name, IsBell_Alarm, Alarm_Pattern) VALUES ('Fire', 1, '3+1|#2'), ('Lockdown', 1, '1+1|#3'), ('All Clear', 1, '5+0|#1'), ('Earthquake', 1, '2+2|#1')"},
                {"INSERT INTO Alarm (Alarm_Name, IsBell_Alarm, Alarm_Pattern) VALUES ('Fire', 0, 'Fire-Alarm.wav|#2'), ('Evacuate', 0, 'Fire-Alarm.wav|#1')"})
            Dim lstNames As ListBox = c.Ctl(Of ListBox)("lstboxAlarmNames")
            ' Fire and Lockdown have their own buttons, so of the four bell alarms only Earthquake
            ' is listed.
            Assert.Equal({"Earthquake"}, lstNames.Items.Cast(Of String))
            Assert.True(c.Ctl(Of Button)("btnFire").Enabled)
            Assert.Equal("Lockdown", c.Ctl(Of Button)("btnLockdown").Text)
            ' SQLite returns COUNT(*) as a 64-bit integer, hence 4L and 0L.
            Assert.Equal(4L, c.Sql("SELECT COUNT(*) FROM Alarm WHERE IsBell_Alarm = 1 AND Settings_Adopted = 1"))
            Assert.Equal(0L, c.Sql("SELECT COUNT(*) FROM Alarm WHERE IsBell_Alarm = 0 AND Settings_Adopted = 1"))

            ' The audio speaker has no Lockdown alarm set up.
            c.Set("intAlarmDeviceType", 2)
            ' Setting the field and calling the loader again switches device type without a
            ' restart; True asks it to rebuild the name list.
            Assert.True(CBool(c.Call("LoadAlarmDataByDeviceTypeAndSetNameList", True)))
            Assert.Equal({"Evacuate"}, lstNames.Items.Cast(Of String))
            Assert.Equal("Fire", c.Ctl(Of Button)("btnFire").Text)
            ' With no speaker row for Lockdown, the button gets an "X " prefix and is disabled.
            Assert.Equal("X Lockdown", c.Ctl(Of Button)("btnLockdown").Text)
            Assert.False(c.Ctl(Of Button)("btnLockdown").Enabled)
            Assert.Equal(2L, c.Sql("SELECT COUNT(*) FROM Alarm WHERE IsBell_Alarm = 0 AND Settings_Adopted = 1"))

            ' Bell and speaker list the alarms of both.
            c.Set("intAlarmDeviceType", 3)
            Assert.True(CBool(c.Call("LoadAlarmDataByDeviceTypeAndSetNameList", True)))
            ' Type 3 lists the bell alarms first, then the speaker alarms.
            Assert.Equal({"Earthquake", "Evacuate"}, lstNames.Items.Cast(Of String))
        End Using
    End Sub
End Class
