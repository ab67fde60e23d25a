Imports System.Data.OleDb

''' <summary>
''' Login dialog that checks a typed username and password against the database and reports the
''' outcome through DialogResult: OK on a match, No once attempts run out, Abort when no connection
''' string exists or admin-only mode runs out of attempts, and Cancel from the cancel button.
''' </summary>
Public Class fclsLoginControllerPlus

    Const gcstrUserAccountTblName As String = "UserAccount"
    Const gcspGetUser As String = "spGetUser"
    Const gcEXECUTE_ As String = "EXECUTE "
    ' number of chars to show as username.
    Const gcintMiniUsernameSize As Integer = 2
    ' maximum attempts allowed to login.
    Const gcintMaxAdminLoginAttempts As Integer = 3
    ''' <summary>
    ''' Limit for non-administrator attempts; in admin-only mode it is also the count at which the
    ''' dialog aborts.
    ''' </summary>
    Const gcintMaxLoginAttempts As Integer = 5

    Dim objLog As clsMessageLog
    Private objSystemInfo As clsSystemInfo

    Dim ltUserList As List(Of iBell_Plus_Lib.User)
    ''' <summary>
    ''' Trimmed, lowercased name from the latest attempt, kept even when that attempt failed.
    ''' </summary>
    Dim strLoginName As String = ""
    Dim blnIsAdminLogin As Boolean
    Dim blnAllowAdminOnly As Boolean


    ''' <summary>
    ''' blnIsController seeds the admin flag and blnAdminOnly restricts the dialog to the
    ''' administrator account.
    ''' </summary>
    Public Sub New(Optional ByVal blnIsController As Boolean = False, _
        Optional ByVal blnAdminOnly As Boolean = False)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        objSystemInfo = New clsSystemInfo()
        ' Only a starting value, because VerifyUser sets blnIsAdminLogin again from the typed name
        ' on every attempt.
        blnIsAdminLogin = blnIsController
        blnAllowAdminOnly = blnAdminOnly
        objLog = New clsMessageLog
    End Sub

    Private Sub fclsLogin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Masks the password box so typed characters are not shown.
        txtboxPassword.PasswordChar = Chr(149)
    End Sub

    ''' <summary>
    ''' Retrieve the his/her infomation from database by username.
    ''' </summary>
    ''' <param name="strUserName"></param>
    ''' <returns>Return User object, otherwise return Nothing.</returns>
    ''' <remarks></remarks>
    Private Function GetUserInfobyUsername(ByVal strUserName As String) As iBell_Plus_Lib.User
        ' Stays Nothing when the query returns no rows, so callers treat an unknown user the same
        ' as a failed lookup.
        Dim objUser As iBell_Plus_Lib.User = Nothing
        Dim strDbConnection As String = objSystemInfo.DbConnectionString
        If String.IsNullOrEmpty(strDbConnection) Then
            objLog.ModelessDisplayAndLog( _
                "GetUserInfobyUsername() Error: Database connection string is null.", _
                "Controller Plus Log")
            ' Without a connection string no login can succeed, so the dialog closes with Abort
            ' for the caller to handle.
            DialogResult = Windows.Forms.DialogResult.Abort
            Me.Close()
            Return objUser
        End If

        Dim clnDbConn As New OleDbConnection(strDbConnection)
        Dim clnOleDbCommand As New OleDbCommand()
        Dim clnNewParam As New OleDbParameter()

        ' The name is passed as a parameter to the stored procedure rather than being joined into
        ' the command text.
        With clnNewParam
            .ParameterName = "inUsername"
            .OleDbType = OleDbType.Char
            .Size = 50
            .Value = strUserName
        End With
        clnOleDbCommand.Parameters.Add(clnNewParam)
        clnOleDbCommand.Connection = clnDbConn
        clnOleDbCommand.CommandText = gcEXECUTE_ & "spGetUserByName"
        Try
            clnDbConn.Open()
            Dim rdrUserResults As OleDbDataReader = clnOleDbCommand.ExecuteReader()
            ' Only the first returned row is read, so if several rows share a name the first one
            ' decides the login.
            If rdrUserResults.HasRows And rdrUserResults.FieldCount > 0 Then
                rdrUserResults.Read()
                objUser = New iBell_Plus_Lib.User
                If IsDBNull(rdrUserResults("User_Name")) Then
                    MsgBox("GetUserInfobyUsername() Error: username is invalid." + vbCrLf + _
                           "Plase ask your administrator to check iBell database.")
                    ' The Finally block still closes the connection on this early return.
                    Return Nothing
                Else
                    objUser.Username = rdrUserResults("User_Name")
                End If
                If Not IsDBNull(rdrUserResults("Pass_word")) Then
                    objUser.Password = rdrUserResults("Pass_word")
                End If
                If Not IsDBNull(rdrUserResults("User_Type")) Then
                    objUser.UserType = rdrUserResults("User_Type")
                End If
                rdrUserResults.Close()
            End If
            clnDbConn.Close()
        Catch exp As Exception
            objLog.ModelessDisplayAndLog( _
                "GetUserInfobyUsername() Exception: " & exp.Message, _
                "Controller Plus Log")
        Finally
            ' Runs on every path, including the early return and the exception path, so the
            ' connection never stays open after this function.
            clnDbConn.Close()
        End Try
        Return objUser
    End Function

    Private Sub btnLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogin.Click
        VerifyUser()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub txtboxUsername_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtboxUsername.TextChanged
        Dim UserName As String = txtboxUsername.Text.Trim
        ' Trimming means a name made only of spaces keeps the login button disabled.
        If String.IsNullOrEmpty(UserName) Then
            btnLogin.Enabled = False
        Else
            btnLogin.Enabled = True
        End If
    End Sub

    Private Sub txtboxUsername_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtboxUsername.KeyPress
        Dim UserName As String = txtboxUsername.Text.Trim
        ' Enter in either text box starts the same check as the button, but only once a non-blank
        ' name is present.
        If Not String.IsNullOrEmpty(UserName) And Asc(e.KeyChar) = Keys.Enter Then
            VerifyUser()
        End If
    End Sub

    Private Sub txtboxPassword_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtboxPassword.KeyPress
        Dim UserName As String = txtboxUsername.Text.Trim
        If Not String.IsNullOrEmpty(UserName) And Asc(e.KeyChar) = Keys.Enter Then
            VerifyUser()
        End If
    End Sub

    Private Sub VerifyUser()
        ' Static locals in an instance method live as long as this form, so failures accumulate
        ' across calls; admin and non-admin attempts are counted separately.
        Static intAdminCounter As Integer = 0
        Static intLoginCounter As Integer = 0

        ' This check is on the untrimmed text, so a name of spaces gets past it and is trimmed to
        ' empty below.
        If String.IsNullOrEmpty(txtboxUsername.Text) Then
            ' OK, they clicked login with a blank username... that should be enough to reset the button to off
            MsgBox("Empty username is invalid.")
            btnLogin.Enabled = False
            Return
        End If
        strLoginName = txtboxUsername.Text.Trim()
        ' Lowercasing makes the admin test case-insensitive: " Administrator " becomes
        ' "administrator" and counts as an admin attempt.
        strLoginName = strLoginName.ToLower
        If strLoginName = "administrator" Then
            blnIsAdminLogin = True
            intAdminCounter += 1
        Else
            blnIsAdminLogin = False
            intLoginCounter += 1
            ' In admin-only mode other names are refused without a password check, and the fifth
            ' such try closes the dialog with Abort.
            If blnAllowAdminOnly Then
                If intLoginCounter >= gcintMaxLoginAttempts Then
                    DialogResult = Windows.Forms.DialogResult.Abort
                    Me.Close()
                    Return
                Else
                    MsgBox("This operation needs administrator to sign up.")
                    Return
                End If
            End If
        End If

        ' Leading and trailing spaces in the password are dropped before comparing.
        Dim strPassword As String = txtboxPassword.Text.Trim
        Dim blnPassed As Boolean = False
        Try
            Dim objUser As iBell_Plus_Lib.User = GetUserInfobyUsername(strLoginName)
            If objUser IsNot Nothing Then
                ' A plain, case-sensitive string comparison with the stored password.
                If strPassword = objUser.Password Then
                    blnPassed = True
                End If
            End If
            If blnPassed Then
                DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            Else
                If blnIsAdminLogin Then
                    ' With a limit of 3, the first and second failed admin attempts only show a
                    ' message, and the third closes the dialog with No.
                    If intAdminCounter < gcintMaxAdminLoginAttempts Then
                        MsgBox("Invalid username or password.")
                    Else
                        MsgBox("Invalid username or password. " + vbCrLf + "Login attempts failed.")
                        DialogResult = Windows.Forms.DialogResult.No
                        Me.Close()
                    End If
                Else
                    If intLoginCounter < gcintMaxLoginAttempts Then
                        MsgBox("Invalid username or password.")
                    Else
                        MsgBox("Invalid username or password. " + vbCrLf + "Login attempts failed.")
                        DialogResult = Windows.Forms.DialogResult.No
                        Me.Close()
                    End If
                End If
            End If
        Catch exp As Exception
            objLog.ModelessDisplayAndLog( _
                "* VerifyUser() Error: " & exp.Message, _
                "Controller Plus Log")
        End Try
    End Sub

    ''' <summary>
    ''' Read by the caller after the dialog closes to learn which account signed in.
    ''' </summary>
    Public ReadOnly Property Username() As String
        Get
            Return strLoginName
        End Get
    End Property

End Class
