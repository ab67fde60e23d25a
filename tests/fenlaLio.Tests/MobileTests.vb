Imports System.Net.Sockets
Imports System.Threading.Tasks

''' <summary>
''' The mobile alarm server, as a mobile device on this machine talks to it.
''' </summary>
Public Class MobileTests

    ''' <summary>
    ''' Sends one request on a connection of its own, as the mobile device does, and returns the reply,
    ''' while the window runs.
    ''' </summary>
    Private Shared Function Send(ByVal strRequest As String, Optional ByVal blnReply As Boolean = True) As String
        ' Runs the exchange on a pool thread so the test thread stays free to pump the window's
        ' messages while it waits; each call opens its own connection to port 1954 on the loopback
        ' address.
        Dim tskReply As Task(Of String) = Task.Run(Function()
                                                         Using client As New TcpClient("127.0.0.1", 1954)
                                                             Dim stream As NetworkStream = client.GetStream()
                                                             Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes(strRequest)
                                                             stream.Write(bytes, 0, bytes.Length)
                                                             ' With no reply wanted, the request is written, the
                                                             ' empty string is returned and the connection is
                                                             ' closed by the Using block.
                                                             If Not blnReply Then Return ""
                                                             ' If the server never answers, Read throws after ten
                                                             ' seconds, and that failure surfaces when Result is
                                                             ' read below.
                                                             stream.ReadTimeout = 10000
                                                             Dim reply(1023) As Byte
                                                             ' One read of at most 1024 bytes is taken as the
                                                             ' whole reply, and only the intRead bytes that
                                                             ' arrived are decoded.
                                                             Dim intRead As Integer = stream.Read(reply, 0, reply.Length)
                                                             Return Text.Encoding.ASCII.GetString(reply, 0, intRead)
                                                         End Using
                                                     End Function)
        ' The pump must see the task finish or the assertion fails; only then is Result read, so
        ' reading it doesn't block the window.
        Assert.True(Controller.PumpUntil(Function() tskReply.IsCompleted))
        Return tskReply.Result
    End Function

    <Fact>
    Public Sub MobileDevicesLogInRunAlarmsAndLogOut()
        Using relay As New Relay("/dev/ttyUSB71"),
              c As Controller = Controller.Started(Controller.Devices(1, 1, relay.Port), Controller.Alarms,
                                                   {"INSERT INTO UserAccount (User_Name, Pass_word, User_Type) VALUES ('Guard', 'gate', 2), ('Pupil', 'desk', 1)"},
                                                   {"UPDATE SystemInfo SET Set_Mobile_Alarm = 1"})
            ' With Set_Mobile_Alarm = 1 in SystemInfo, the note shows Yes from the start.
            Assert.Equal("Yes", c.Ctl(Of TextBox)("txtboxMobileAlarmNote").Text)
            Assert.True(Controller.PumpUntil(Function() c.Status().Contains(">> Mobile Alarm Server started...")))

            ' A device that connects and sends nothing holds up no other.
            Using silent As New TcpClient("127.0.0.1", 1954)
                ' The silent client stays connected through this whole login, so a verified reply
                ' shows that an idle connection doesn't stall the others; the reply ends in a
                ' numeric id and a literal dollar.
                Assert.Matches("^Reply\|Verified\|\d+\$$", Send("Login|Guard&gate|0$"))
            End Using
            Dim strReply As String = Send("Login|Guard&gate|0$")
            Assert.Matches("^Reply\|Verified\|\d+\$$", strReply)
            ' For Reply|Verified|123$ the third field is 123$, and trimming the dollar leaves 123,
            ' the session id that every later request of this session carries.
            Dim strID As String = strReply.Split("|"c)(2).TrimEnd("$"c)
            ' An accepted alarm is echoed as Reply|<name> applied|id$; the status line and the
            ' relay's on command then confirm that it ran.
            Assert.Equal("Reply|Fire Alarm applied|" & strID & "$", Send("AlarmOption|Fire Alarm|" & strID & "$"))
            Assert.True(Controller.PumpUntil(Function() c.Status().Contains("* Fire alarm applied by a mobile alarm user.")))
            Assert.True(Controller.PumpUntil(Function() relay.Commands().Contains("relay on")))
            Assert.Equal("Reply|Stop Alarm applied|" & strID & "$", Send("AlarmOption|Stop Alarm|" & strID & "$"))
            Assert.True(Controller.PumpUntil(Function() c.Status().Contains("The alarm is stopped by a mobile alarm user.")))
            ' An alarm name the server doesn't find still gets a Reply with the same session id,
            ' ending in was not found.
            Assert.Equal("Reply|Bell Test was not found|" & strID & "$", Send("AlarmOption|Bell Test|" & strID & "$"))

            ' A request without the closing dollar sign is refused as an invalid request.
            Assert.Equal("Info|Invalid request|SERVER_ID_PLACEHOLDER$", Send("no dollar"))
            Dim strPupil As String = Send("Login|Pupil&desk|0$")
            ' The login is valid, but this user's User_Type is 1 rather than 2, so it gets the
            ' permission refusal, still with a numeric id.
            Assert.Matches("^Reply\|You have no permission to run alarm.\|\d+\$$", strPupil)
            Dim strWrong As String = Send("Login|Guard&wall|0$")
            Assert.Matches("^Reply\|Incorrect username or password.\|\d+\$$", strWrong)
            ' An unknown user name gets the same reply as a wrong password.
            Assert.Matches("^Reply\|Incorrect username or password.\|\d+\$$", Send("Login|Nobody&gate|0$"))
            ' Field 2 of the failed login's reply still ends in the dollar, so this is a complete
            ' request carrying an id that was never verified; it is answered as unauthorised with
            ' id 0.
            Assert.Equal("Info|Unauthorised connection.|0$", Send("AlarmOption|Fire Alarm|" & strWrong.Split("|"c)(2)))

            ' A logged-out session, then an expired one.
            Send("Logout|x|" & strID & "$", blnReply:=False)
            ' Logout gets no reply, so the status line is the only sign that the session was
            ' removed.
            Assert.True(Controller.PumpUntil(Function() c.Status().Contains(strID & " was logout and the user data was removed.")))
            ' The logged-out id is then refused with Session ended and id 0.
            Assert.Equal("Info|Session ended.|0$", Send("AlarmOption|Lockdown Alarm|" & strID & "$"))
            Dim strOther As String = Send("Login|Guard&gate|0$").Split("|"c)(2).TrimEnd("$"c)
            Dim dictStart As Dictionary(Of Integer, DateTime) = CType(c.Get("ID_ConnetionStartTime_dict"), Dictionary(Of Integer, DateTime))
            ' Setting the second session's start 200 seconds back in the server's own dictionary
            ' is enough for its next request to be refused as timed out.
            dictStart(CInt(strOther)) = Now.AddSeconds(-200)
            Assert.Equal("Info|Session timeout.|0$", Send("AlarmOption|Lockdown Alarm|" & strOther & "$"))

            ' Mobile alarms turned off: the server stops at the next request.
            Assert.True(Controller.PumpUntil(Function() c.Status().Contains("rejected for session timeout")))
            ' The setting is changed in the database and UpdateSystemData reloads it, so the note
            ' turns to No; the server stops only when a further request arrives, and that request
            ' gets the stopped reply.
            c.Sql("UPDATE SystemInfo SET Set_Mobile_Alarm = 0")
            Assert.True(CBool(c.Call("UpdateSystemData")))
            Assert.Equal("No", c.Ctl(Of TextBox)("txtboxMobileAlarmNote").Text)
            Assert.Equal("Info|Alarm server was stopped.|0$", Send("Login|Guard&gate|0$"))
            Assert.True(Controller.PumpUntil(Function() c.Status().Contains(">> Mobile Alarm Server is exited...")))
        End Using
    End Sub

    <Fact>
    Public Sub AMobileAllClearRingsItsBellPattern()
        Using relay As New Relay("/dev/ttyUSB72"),
              c As Controller = Controller.Started(Controller.Devices(1, 1, relay.Port), Controller.Alarms, Controller.Users, {"UPDATE SystemInfo SET Set_Mobile_Alarm = 1"})
            Assert.True(Controller.PumpUntil(Function() c.Status().Contains(">> Mobile Alarm Server started...")))
            ' Teacher&chalk comes from Controller.Users; field 2 of its reply, with the dollar
            ' trimmed, is the session id.
            Dim strID As String = Send("Login|Teacher&chalk|0$").Split("|"c)(2).TrimEnd("$"c)
            Send("AlarmOption|Fire Alarm|" & strID & "$")
            Assert.True(Controller.PumpUntil(Function() relay.Commands().Contains("relay on")))
            ' All Clear sent while the Fire alarm runs is echoed as applied, and the status later
            ' reports it finished.
            Assert.Equal("Reply|All Clear applied|" & strID & "$", Send("AlarmOption|All Clear|" & strID & "$"))
            Assert.True(Controller.PumpUntil(Function() c.Status().Contains("All Clear finished.")))

            ' The server stops at the next request, and leaves the port to the next test.
            c.Sql("UPDATE SystemInfo SET Set_Mobile_Alarm = 0")
            c.Call("UpdateSystemData")
            ' The reply isn't checked; the request is there only to make the server stop and free
            ' port 1954.
            Send("Login|Teacher&chalk|0$")
        End Using
    End Sub
End Class
