''' <summary>
''' Exit Controller, hide and restore, the clock and the logs.
''' </summary>
Public Class WindowTests

    <Fact>
    Public Sub ExitControllerNeedsTheAdministratorThenStopsTheRelayAndCloses()
        Using relay As New Relay("/dev/ttyUSB94"), c As New Controller()
            Controller.MakeDatabase(c.Root, {"UPDATE SystemInfo SET Bell_Device_Type = 1, Alarm_Device_Type = 1, Relay_Port = ?1", relay.Port},
                {"INSERT INTO UserAccount (User_Name, Pass_word, User_Type) VALUES ('Teacher', 'chalk', 2), ('Administrator', 'key', 3)"})
            c.Start()
            Dim btnExit As Button = c.Ctl(Of Button)("btnExitController")

            c.Answer("No")
            btnExit.PerformClick()
            c.Answer("Yes", "teacher/chalk", "Cancel")
            btnExit.PerformClick()
            Assert.Contains("This operation needs administrator to sign up.", c.Seen)
            c.Answer("Yes", "administrator/a", "administrator/b", "administrator/c")
            btnExit.PerformClick()
            Assert.Equal("You do not have permission to exit the iBell Controller Plus program.", c.Seen.Last())
            Assert.False(c.Form.IsDisposed)
            Assert.True(CType(c.Get("CheckUpdateTimer"), System.Windows.Forms.Timer).Enabled)

            c.Answer("Yes", "Administrator/key")
            btnExit.PerformClick()
            Assert.True(Controller.PumpUntil(Function() c.Form.IsDisposed))
            Assert.Equal("iBell Controller Plus is exited by Administrator.", c.Seen.Last())
            Assert.True(Controller.PumpUntil(Function() relay.Commands().Contains("relay off")))
            Assert.Contains("------ End of iBell Controller Plus ------", c.Log())
        End Using
    End Sub
End Class
