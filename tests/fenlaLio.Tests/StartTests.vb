''' <summary>
''' The program's start: its own Load handler up to the licence check, and the device set-up that
''' follows the check.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartReadsTheDatabaseThenTheLicenceRefusalIsShownLoggedAndTheWindowCloses()
        ' The database is built where the program looks for it, so Load gets past the database
        ' check to the licence check.
        Controller.MakeDatabase(Application.StartupPath)
        Using c As New Controller(blnFromStart:=True)
            Assert.True(Controller.PumpUntil(Function() c.Form.IsDisposed))
            ' Seen holds the message boxes that were shown, in this order.
            Assert.Equal({"The application is closing.", "ValidateLicenseAndActivation failed."}, c.Seen)
            Dim strLog As String = c.Log()
            Assert.Contains("------ Start of iBell Controller Plus ------", strLog)
            Assert.Contains("ValidateLicenseAndActivation failed.", strLog)
            ' The log has the start banner but not the starting line, because the refusal comes
            ' first.
            Assert.DoesNotContain("iBell Controller Plus starting", strLog)
        End Using
    End Sub

    <Fact>
    Public Sub StartWithoutTheDatabaseSaysSoAndCloses()
        ' No database is made here, so the check fails and Load closes the window.
        Using c As New Controller(blnFromStart:=True)
            Assert.True(Controller.PumpUntil(Function() c.Form.IsDisposed))
            Assert.Equal({"CheckDatabase() Error: Database folder " & c.Root & "\Database was not found.", "Database not found. iBell Controller Plus is exiting."}, c.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub AnUnknownBellDeviceTypeClosesTheController()
        ' ?1 takes the value after the SQL, 7, a device type that set-up doesn't know; it is
        ' logged and the window closes.
        Using c As Controller = Controller.Started({"UPDATE SystemInfo SET Bell_Device_Type = ?1", 7})
            Assert.Contains("Unknown bell device type 7", c.Log())
            Assert.True(Controller.PumpUntil(Function() c.Form.IsDisposed))
        End Using
    End Sub

    <Fact>
    Public Sub DeviceSetUpShowsTheDevicesAndTheirStatus()
        Using c As Controller = Controller.Started(Controller.Devices(3, 1, "/dev/ttyUSB77"))
            ' Devices(3, 1, port) gives bell device 3 and alarm device 1, shown here by these
            ' names.
            Assert.Equal("Bell & Speaker", c.Ctl(Of TextBox)("txtboxBellDevice").Text)
            Assert.Equal("Electric Bell", c.Ctl(Of TextBox)("txtboxAlarmDevice").Text)
            Assert.Contains("USB Serial Port (/dev/ttyUSB77) for the USB relay was not found. " & vbNewLine & "Please make sure the USB relay is plugged in.", c.Seen)
            ' The first database check, five seconds on, shows the device status.
            Assert.True(Controller.PumpUntil(Function() c.Status().Contains("Database is accessible.")))
            Dim strStatus As String = c.Status()
            ' The speaker still works, so the controller is only partially operational, and the
            ' bell button stays enabled.
            Assert.Contains("Audio bell is operational. Controller Plus is partially operational.", strStatus)
            Assert.Contains("* Warning: USB Relay is Not connected. Electrical bell is Not operational.", strStatus)
            Assert.Equal("Bell Alarm Fault", c.Ctl(Of Label)("lblAlarmWarning").Text)
            Assert.True(c.Ctl(Of Button)("btnRingOrStopBell").Enabled)
            Assert.Equal("No", c.Ctl(Of TextBox)("txtboxMobileAlarmNote").Text)
        End Using
    End Sub
End Class
