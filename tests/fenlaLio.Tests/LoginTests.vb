''' <summary>
''' The login dialog, checked against UserAccount.
''' </summary>
Public Class LoginTests

    ''' <summary>
    ''' The database holds only the two user accounts; CheckDatabase is run so the dialog can find
    ''' it, and Start never runs.
    ''' </summary>
    Private Shared Function Started() As Controller
        Dim c As New Controller()
        Controller.MakeDatabase(c.Root, Controller.Users)
        c.Get("objSystemInfo").CheckDatabase()
        Return c
    End Function

    <Fact>
    Public Sub RightPasswordGivesOkAndTheUserName()
        Using c As Controller = Started(), dialog As New fclsLoginControllerPlus(True, False)
            ' ShowDialog blocks, but its modal loop still runs the Answerer timer, which types
            ' each queued reply and clicks Login. The first reply fails, and the second one
            ' succeeds although the typed name's case differs from the stored 'Teacher'.
            c.Answer("teacher/wrong", "TEACHER/chalk")
            Assert.Equal(DialogResult.OK, dialog.ShowDialog())
            ' The name comes back in lower case whatever case was typed.
            Assert.Equal("teacher", dialog.Username)
            Assert.Equal({"Invalid username or password."}, c.Seen)
            ' Another instance finds the database where the first one was told it is.
            Assert.True(New clsSystemInfo().CheckDatabase())
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordsEndInNoAtTheAttemptLimit()
        Using c As Controller = Started(), dialog As New fclsLoginControllerPlus(True, False)
            ' An administrator name ends the dialog after three wrong tries; the teacher below
            ' gets five, each with a message box.
            c.Answer("administrator/a", "administrator/b", "administrator/c")
            Assert.Equal(DialogResult.No, dialog.ShowDialog())
            Assert.Equal("Invalid username or password. " & vbCrLf & "Login attempts failed.", c.Seen.Last())
        End Using
        Using c As Controller = Started(), dialog As New fclsLoginControllerPlus(True, False)
            c.Answer("teacher/a", "teacher/b", "teacher/c", "teacher/d", "teacher/e")
            Assert.Equal(DialogResult.No, dialog.ShowDialog())
            Assert.Equal(5, c.Seen.Count)
        End Using
    End Sub

    <Fact>
    Public Sub AdministratorOnlyModeTurnsOtherUsersAway()
        ' The second True lets only the administrator through: the teacher's correct login is
        ' refused with a message and the administrator's is accepted.
        Using c As Controller = Started(), dialog As New fclsLoginControllerPlus(True, True)
            c.Answer("teacher/chalk", "Administrator/key")
            Assert.Equal(DialogResult.OK, dialog.ShowDialog())
            Assert.Equal({"This operation needs administrator to sign up."}, c.Seen)
        End Using
        ' The fifth try, with the right password, still ends the dialog without OK.
        Using c As Controller = Started(), dialog As New fclsLoginControllerPlus(True, True)
            c.Answer("teacher/chalk", "teacher/chalk", "teacher/chalk", "teacher/chalk", "teacher/chalk")
            ' The fifth try ends the dialog with Abort and no fifth message box, so only four are
            ' seen.
            Assert.Equal(DialogResult.Abort, dialog.ShowDialog())
            Assert.Equal(4, c.Seen.Count)
        End Using
    End Sub
End Class
