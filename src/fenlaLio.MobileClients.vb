Imports System.IO
Imports System.Net.Sockets
Imports iBell_Plus_Lib
Imports System.IO.Ports
Partial Public Class fenlaLio
    Inherits System.Windows.Forms.Form

#Region "Customised Class DataStore to store client socket and message"
    Private Class DataStore
        Private Shared intConnectionID As Integer
        Private Shared strUserData As String
        Private Shared tcpClientSocket As TcpClient
        Public Sub New()
            intConnectionID = Nothing
            strUserData = ""
            tcpClientSocket = Nothing
        End Sub

        Public Sub Store(strUsrData As String, intCnnID As Integer, tcpSocket As TcpClient)
            strUserData = strUsrData
            intConnectionID = intCnnID
            tcpClientSocket = tcpSocket
        End Sub

        Public ReadOnly Property CnnID() As Integer
            Get
                Return intConnectionID
            End Get
        End Property

        Public ReadOnly Property UserData() As String
            Get
                Return strUserData
            End Get
        End Property

        Public ReadOnly Property ClientSocket() As TcpClient
            Get
                Return tcpClientSocket
            End Get
        End Property

    End Class
#End Region

#Region "Network Processing"

#Region "Alarm Socket Processing Subs & Functions"

#Region "process alarm user info (username & password)"
    ''' <summary>
    ''' 1. 26/09/2013
    ''' <para>to process username and password login info</para>
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub processLoginInfo()
        Dim intCnnID As Integer = dsData.CnnID            'get connection ID
        Dim strUsername As String = ""
        Dim clientSocket As TcpClient = dsData.ClientSocket

        Try
            'Remove the old socket of this connection from ID_Socket_dict.
            If ID_Socket_dict.ContainsKey(intCnnID) Then
                ID_Socket_dict.Remove(intCnnID)
            End If
            'Log the user connection into ID_Socket_dict
            ID_Socket_dict(intCnnID) = dsData.ClientSocket


            'Check if exceeded login limit or not 
            If ID_LoginCount_dict.ContainsKey(intCnnID) Then
                If ID_LoginCount_dict(intCnnID) > intMaxLoginNum Then
                    sendReply(strcstExceedLoginLimit, clientSocket)
                    If ID_Username_dict.ContainsKey(intCnnID) Then
                        strUsername = ID_Username_dict(intCnnID)
                    End If

                    logAlarmMessageAndAddToStatusBox("The mobile alarm user: " & strUsername & " login attempts exceeded limit and was rejected.")
                    'Close the socket and clear all users' info for being exceed login limit
                    RemoveUserInfoByID(intCnnID)
                    'End processing the next line
                    Exit Sub
                Else
                    ID_LoginCount_dict(intCnnID) += 1
                End If
            Else
                ID_LoginCount_dict(intCnnID) = 1
            End If


            Dim usrDataArray() As String            'usrDataArray(0) for username, usrDataArray(1) for password

            'Get username and password
            usrDataArray = Split(dsData.UserData, "&")
            If Not usrDataArray.Length = 2 Then
                sendReply(strcstInvalidData, clientSocket)
                logAlarmMessageAndAddToStatusBox("* processLoginInfo() Error: Invalid login format.")
                Exit Sub
            End If

            'Retrieve username and password information.
            strUsername = usrDataArray(0)
            Dim password As String = usrDataArray(1)
            'Check if username is empty
            If String.IsNullOrEmpty(strUsername) Then
                sendReply(strcstInfoEmptyUsernameOrPassword, clientSocket)
                logAlarmMessageAndAddToStatusBox("The mobile alarm username is empty.")
                Exit Sub
            End If

            'Check if password is empty
            If String.IsNullOrEmpty(password) Then
                sendReply(strcstInfoEmptyUsernameOrPassword, clientSocket)
                logAlarmMessageAndAddToStatusBox("The password is empty.")
                Exit Sub
            End If

            'Authorise (login verification)
            Dim intVerificationCode As Integer 'Integer: stores the result of verificaiton
            Dim strReplyMessage As String 'String: stores the reply message of user authorisation
            Dim strResult As String = ""

            intVerificationCode = verifyAlarmLogin(strUsername, password, intCnnID)
            strReplyMessage = strcstReplyPrefix

            If intVerificationCode = intcstLoginSucceeded Then
                'Log this mobile alarm user connection.

                If ID_Verification_dict.ContainsKey(intCnnID) Then
                    ID_Verification_dict.Remove(intCnnID)
                End If
                ID_Verification_dict(intCnnID) = True


                'Record the login time for calculating the session length (In seconds)
                If ID_ConnetionStartTime_dict.ContainsKey(intCnnID) Then
                    ID_ConnetionStartTime_dict.Remove(intCnnID)
                End If
                ID_ConnetionStartTime_dict(intCnnID) = Now
                strReplyMessage = strReplyMessage & "Verified"
                strResult = "Verified"
                logAlarmMessageAndAddToStatusBox("The mobile alarm user: " & strUsername & " logged in.")
            ElseIf intVerificationCode = intcstLoginFailed Then
                'Update verification information in ID_Verification_dict
                If ID_Verification_dict.ContainsKey(intCnnID) Then
                    ID_Verification_dict.Remove(intCnnID)
                End If
                ID_Verification_dict(intCnnID) = False
                strReplyMessage = strReplyMessage & strcstIncorrectLoginInfo
                strResult = strcstIncorrectLoginInfo
            ElseIf intVerificationCode = intcstNoPermission Then
                'Clear this mobile alarm user connection info 
                If ID_Verification_dict.ContainsKey(intCnnID) Then
                    RemoveUserInfoByID(intCnnID)
                End If
                strReplyMessage = strReplyMessage & strcstNoAlarmPermission
                strResult = strcstNoAlarmPermission
            End If

            strReplyMessage = strReplyMessage & "|" & intCnnID & "$"

            sendReply(strReplyMessage, clientSocket)
            logAlarmMessageAndAddToStatusBox(strResult & " -- responded to user: " & strUsername & " on login request.")

        Catch ex As Exception

            logAlarmMessageAndAddToStatusBox("processLoginInfo() Exception 2: " & ex.Message)
            logAlarmMessageAndAddToStatusBox("processLoginInfo() Note: connection from the mobile alarm user: " & strUsername & " with ID: " & intCnnID & " was disconnected.")
            'Close the socket and clear all users' info for being disconnected on the way of exchanging the information
            RemoveUserInfoByID(intCnnID)
            logAlarmMessageAndAddToStatusBox("The user data has been removed.")
        End Try
    End Sub

#End Region

#Region "process alarm info"
    ''' <summary>
    ''' 1. 30/01/2014
    ''' <para>to process alarm info</para>
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub processAlarmInfo()
        Dim strAlarmTitle As String = "Alarm option not found."
        Dim alarmFlag As Boolean = False
        Dim intCnnID As Integer = dsData.CnnID
        Dim usrData As String = dsData.UserData.Trim
        Dim clientSocket As TcpClient = dsData.ClientSocket
        Dim strUsername As String = ""

        If ID_Socket_dict.ContainsKey(intCnnID) Then
            ID_Socket_dict.Remove(intCnnID)
            'Log the user connection into ID_Socket_dict
            ID_Socket_dict(intCnnID) = dsData.ClientSocket
        End If


        'Log out of service if the user data has been erased from the dictionary
        If Not (ID_Socket_dict.ContainsKey(intCnnID)) Then
            sendReply(strcstInfoSessionEnded, clientSocket)
            logAlarmMessageAndAddToStatusBox("An alarm request by the connection with ID: " & intCnnID & " was rejected for connection exit.")
            Exit Sub
        End If

        'use ID_Verification_dict.ContainsKey(intCnnID) to check if intCnnID exists or not.
        If ID_Verification_dict.ContainsKey(intCnnID) Then
            If Not ID_Verification_dict(intCnnID) Then
                sendReply(strcstInfoUnauthorisedConnection, clientSocket)
                If ID_Username_dict.ContainsKey(intCnnID) Then
                    strUsername = ID_Username_dict(intCnnID)
                End If
                logAlarmMessageAndAddToStatusBox("The user: " & strUsername & " with ID: " & intCnnID & " was rejected for verification failure.")
                Exit Sub
            End If
        Else
            sendReply(strcstInfoUnauthorisedConnection, clientSocket)
            logAlarmMessageAndAddToStatusBox("The connection ID: " & intCnnID & " was not found in ID_Verification_dict.")
            Exit Sub
        End If


        Try

            'The first block of this "If..." handles alarm requests from the mobile alarm
            usrData = dsData.UserData.Trim
            If usrData = "Fire Alarm" Then
                'start bell by fire alarm
                StartFireAlarm()
                alarmFlag = True

            ElseIf usrData = "Lockdown Alarm" Then
                'start bell by lockdown alarm
                StartLockdownAlarm()
                alarmFlag = True

            ElseIf usrData = "Stop Alarm" Then
                StartStopAlarm()
                alarmFlag = True

            ElseIf usrData = "All Clear" Then
                StartClearAlarm()
                alarmFlag = True

            Else
                'unknown alarm option
                strAlarmTitle = usrData & " was not found"
                alarmFlag = False

            End If

            If alarmFlag Then
                strAlarmTitle = usrData & " applied"
            End If

            Dim strResponseInfo As String = strcstReplyPrefix & strAlarmTitle & "|" & intCnnID & "$"


            'Send the result of the alarm request back to the mobile alarm
            sendReply(strResponseInfo, clientSocket)
            If ID_Username_dict.ContainsKey(intCnnID) Then
                strUsername = ID_Username_dict(intCnnID)
            End If
            logAlarmMessageAndAddToStatusBox(strAlarmTitle & " -- responded to user: " & strUsername & " on alarm request.")
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("processAlarmInfo() Exception: " & ex.Message)
            objLog.TraceLog("processAlarmInfo() Exception: " & ex.Message, "Alarm Log")
        End Try


    End Sub
#End Region

#Region "process logout request"
    ''' <summary>
    ''' 1. 30/01/2014
    ''' <para>to process logout request</para>
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub processLogoutRequest(intCnnID As Integer)
        'intCnnID: stores the ID of the connection
        Dim strTitle As String                          'stores the title of the message
        Dim strUsername As String                       'stores the username of the connection

        Try

            'if connection exists, remove the user data
            If ID_Socket_dict.ContainsKey(intCnnID) Then
                strTitle = "The user with connection ID: "
                strUsername = ""
                If ID_Username_dict.ContainsKey(intCnnID) Then
                    strUsername = ID_Username_dict(intCnnID)
                    strTitle = "The user: " & strUsername & " with connection ID: "
                End If

                'remove user data by ID
                RemoveUserInfoByID(intCnnID)
                logAlarmMessageAndAddToStatusBox(strTitle & intCnnID & " was logout and the user data was removed.")
            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("processLogoutRequest() Exception: " & ex.Message)
            objLog.TraceLog("processLogoutRequest() Exception: " & ex.Message, "Alarm Log")
        End Try
    End Sub

#End Region

#Region "Authorise (login verification)"
    ''' <summary>
    ''' 1. 27/09/2013
    ''' <para>Function verifyAlarmLogin: verify the username and password against the database.
    ''' return number: -1 for wrong password; 0 for no alarm permission; 1 for correct.</para>
    ''' </summary>
    ''' <remarks></remarks>
    Private Function verifyAlarmLogin(strUsernm As String, strPassword As String, intCnnID As Integer) As Integer
        Dim intResult As Integer = intcstLoginFailed 'to initialize intResult to "Wrong Password"
        strUsername = strUsernm.Trim

        If strUsername.Length >= 2 Then
            strUsername = strUsername.ToLower()
            Try
                'Get the user information from the database
                Dim objUser As User = GetUserInfobyUsername(strUsername)

                'Condition: if username does not exist
                If objUser Is Nothing Then
                    intResult = intcstLoginFailed
                    Return intResult
                End If

                If objUser.UserType < 2 Then
                    intResult = intcstNoPermission   'to set result to "No alarm permission"
                Else
                    'Condition: if username and password match
                    If strPassword = objUser.Password Then
                        intResult = intcstLoginSucceeded 'to set result to "Correct"

                        'Remove the old username of this connection from ID_Username_dict
                        If ID_Username_dict.ContainsKey(intCnnID) Then
                            ID_Username_dict.Remove(intCnnID)
                        End If

                        'Clear other identical usernames
                        ClearUserDataByName(strUsername)

                        'Add the user to the dictionary ID_Username_dict
                        ID_Username_dict(intCnnID) = strUsername
                    Else
                        intResult = intcstLoginFailed
                    End If
                End If

            Catch ex As Exception
                logControllerMessageAndAddToStatusBox("verifyAlarmLogin() Exception: " & ex.Message)
                objLog.TraceLog("verifyAlarmLogin() Exception: " & ex.Message, "Alarm Log")
                Return intcstNoPermission
            End Try
        End If
        Return intResult
    End Function
#End Region

#Region "Send reply back to the mobile alarm"
    ''' <summary>
    ''' 1. 26/09/2013
    ''' <para>sendReply sub: send reply message from server to the mobile alarm.</para>
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub sendReply(strReply As String, clientSocket As TcpClient)
        Try
            'Condition: if the stream has permission to write informations to the network.
            Dim networkStream As System.Net.Sockets.NetworkStream = clientSocket.GetStream
            If Not networkStream.CanWrite Then
                logAlarmMessageAndAddToStatusBox("sendReply() Error: the stream cannot write.")
                Exit Sub
            End If

            'Otherwise, send the message back to the mobile alarm
            Dim sendBytes As [Byte]() = System.Text.Encoding.ASCII.GetBytes(strReply)
            networkStream.Write(sendBytes, 0, sendBytes.Length)
            networkStream.Flush()

        Catch ex As Exception
            logAlarmMessageAndAddToStatusBox("sendReply() Exception: " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Get User Information by username"
    ''' <summary>
    ''' 1. 29/09/2013
    ''' <para>Function GetUserInfobyUsername: retrieve the password and the user type of the user account
    ''' from the database by the stored procedure spGetUserByName.</para>
    ''' </summary>
    ''' <remarks></remarks>
    Private Function GetUserInfobyUsername(strUserName As String) As User

        Dim objUser As User = Nothing               'User object instantiation as the return of this function
        Dim strConnString As String = objSystemInfo.DbConnectionString
        If String.IsNullOrEmpty(strConnString) Then
            objLog.ModelessDisplayAndLog("GetUserInfobyUsername() Error: database connection string.", "Alarm Log")
            Return Nothing
        End If
        Dim dbconn As OleDb.OleDbConnection = New OleDb.OleDbConnection(strConnString)  'declare database connection object
        Dim pUsername As OleDb.OleDbParameter       'parameter in stored procedures

        Dim objComm As OleDb.OleDbCommand = New OleDb.OleDbCommand

        'user account parameters

        'Username Parameter
        pUsername = New OleDb.OleDbParameter
        With pUsername
            .ParameterName = "inUsername"
            .OleDbType = OleDb.OleDbType.Char
            .Size = 50
            .Value = strUserName
        End With
        objComm.Parameters.Add(pUsername)
        objComm.Connection = dbconn
        objComm.CommandText = "EXECUTE " & "spGetUserByName"

        Dim id As Integer = 0
        Dim username As String = ""
        Dim password As String = ""
        Dim user_type As Integer = -1

        'retrieve information of the user account in the database
        Try
            dbconn.Open()
            Dim reader As OleDb.OleDbDataReader = objComm.ExecuteReader()
            If reader.HasRows And reader.FieldCount > 0 Then
                'read the user record
                reader.Read()
                If IsDBNull(reader("User_Name")) Then
                    objLog.ModelessDisplayAndLog("GetUserInfobyUsername() Error: username is invalid." & vbNewLine & _
                                                 "Plase ask your administrator to check iBell database.", "Alarm Log")
                    Return Nothing
                End If

                If Not IsDBNull(reader("Pass_word")) Then
                    password = reader("Pass_word")
                End If

                If Not IsDBNull(reader("User_Type")) Then
                    user_type = reader("User_Type")
                End If


                reader.Close()
            Else
                Return Nothing 'no such user
            End If

            dbconn.Close()

            objUser = New User
            objUser.ID = id
            objUser.Username = username
            objUser.Password = password
            objUser.UserType = user_type

        Catch ex As Exception
            logAlarmMessageAndAddToStatusBox("* GetUserInfobyUsername() Exception: " & ex.Message)
            Return Nothing
        Finally
            dbconn.Close()
        End Try

        Return objUser
    End Function
#End Region
#End Region

#Region "Customised Property to check if the connection is valid"
    ''' <summary>
    ''' 1. 29/09/2013
    ''' <para>Property isConnectionValid: If the client socket object is still in the dictionary ID_Socket_dict
    ''' ,this function will return TRUE for its existence; otherwise it will return FALSE.</para>
    ''' </summary>
    ''' <remarks></remarks>
    Default Public ReadOnly Property isConnectionValid(ByVal intCnnID As Integer) As Boolean
        Get
            If ID_Socket_dict.ContainsKey(intCnnID) Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' 1. 07/10/2013
    ''' <para>Property isConnectionAuthorised: If the connection is authorised,
    ''' ,this function will return TRUE for correct. FAlSE for unauthorised(incorrect)</para>
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property isConnectionAuthorised(ByVal intCnnID As Integer) As Boolean
        Get
            If ID_Verification_dict.ContainsKey(intCnnID) Then
                Return ID_Verification_dict(intCnnID)
            End If
            Return False
        End Get

    End Property

    ''' <summary>
    ''' 1. 11/11/2013
    ''' <para>Function isConnectionTimeout: If login time exceeds 180 seconds, the connection will be disconnected.
    ''' ,this function will return TRUE for timeout; otherwise return FALSE</para>
    ''' </summary>
    ''' <remarks></remarks>
    Private Function isConnectionTimeout(ByVal intCnnID As Integer) As Boolean
        Dim Result As Boolean = False               'stores the result of the time out checking

        Try
            If Not ID_ConnetionStartTime_dict.ContainsKey(intCnnID) Then Return True

            'calculate the session length in seconds
            Dim duration As TimeSpan = Now.Subtract(ID_ConnetionStartTime_dict(intCnnID))
            Dim secondLength As Long = 0
            Dim secondsPerDay As Long = 24 * 60 * 60
            Dim secondsPerHour As Long = 3600
            Dim secondsPerMinute As Long = 60
            secondLength = duration.Days * secondsPerDay + duration.Hours * secondsPerHour + duration.Minutes * secondsPerMinute + duration.Seconds
            If secondLength > intcstMaxConnectionTime Then
                Result = True

                'Disconnect by server when time is out
                RemoveUserInfoByID(intCnnID)
            End If

        Catch ex As Exception
            logAlarmMessageAndAddToStatusBox("* Property isConnectionTimeout() Exception: " & ex.Message)
            Return False
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' 1. 11/11/2013
    ''' <para>Subroutine CheckAlarmUserConnectionTimeout: If login time exceeds 180 seconds, the connection will be disconnected.
    ''' The subroutine detects the connections' time out, and disconnects all the connections
    ''' which are time out.</para>
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CheckAlarmUserConnectionTimeout()
        'If there is no connection, there is no need to check the time out
        If ID_ConnetionStartTime_dict.Count < 1 Then Exit Sub

        Dim duration As TimeSpan
        Dim intCnnID As Integer
        Dim startTime As DateTime
        Dim secondLength As Long = 0
        Dim secondsPerDay As Long = 24 * 60 * 60
        Dim secondsPerHour As Long = 3600
        Dim secondsPerMinute As Long = 60
        Dim listTimeOut As New Generic.List(Of Integer)

        Try
            'Detect if the connection is time out and add its ID into listTimeOut object.
            For Each item As Generic.KeyValuePair(Of Integer, DateTime) In ID_ConnetionStartTime_dict
                intCnnID = item.Key
                startTime = item.Value
                duration = Now.Subtract(startTime)
                secondLength = duration.Days * secondsPerDay + duration.Hours * secondsPerHour + duration.Minutes * secondsPerMinute + duration.Seconds
                If secondLength > intcstMaxConnectionTime Then listTimeOut.Add(intCnnID)
            Next

            'If there is the time out connection, stop the connections
            'with the ID which is stored in listTimeOut.
            If listTimeOut.Count > 0 Then
                For Each item As Integer In listTimeOut
                    'Disconnect by server when time is out
                    RemoveUserInfoByID(item)
                Next
            End If

        Catch ex As Exception
            logAlarmMessageAndAddToStatusBox("CheckAlarmUserConnectionTimeout() Exception: " & ex.Message)
        End Try
    End Sub

#End Region


#End Region


#Region "Remove User Information"

    ''' <summary>
    ''' 1. 11/11/2013
    ''' <para>RemoveUserInfoByID sub: Close the TCP connection and remove the user information accroding to the original ID.</para>
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RemoveUserInfoByID(intCnnID As Integer)
        Try

            'close the socket from ID_socket_dict
            If (ID_Socket_dict.ContainsKey(intCnnID)) Then
                ID_Socket_dict(intCnnID).Close()
            End If

            'remove the socket from ID_socket_dict
            If (ID_Socket_dict.ContainsKey(intCnnID)) Then
                ID_Socket_dict.Remove(intCnnID)
            End If
            'remove the user info from ID_Username_dict
            If (ID_Username_dict.ContainsKey(intCnnID)) Then
                ID_Username_dict.Remove(intCnnID)
            End If
            'remove the user login count info from ID_LoginCount_dict
            If (ID_LoginCount_dict.ContainsKey(intCnnID)) Then
                ID_LoginCount_dict.Remove(intCnnID)
            End If

            'remove the user info from ID_Verification_dict
            If (ID_Verification_dict.ContainsKey(intCnnID)) Then
                ID_Verification_dict.Remove(intCnnID)
            End If
            'remove the connection start time from ID_ConnetionStartTime_dict
            If (ID_ConnetionStartTime_dict.ContainsKey(intCnnID)) Then
                ID_ConnetionStartTime_dict.Remove(intCnnID)
            End If


        Catch ex As Exception
            logAlarmMessageAndAddToStatusBox("RemoveUserInfoByID() Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' 1. 11/11/2013
    ''' <para>CloseClientSocketsAndClearAllDictionaries sub: Close the TCP connections and clear all the user dictionaries.</para>
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CloseClientSocketsAndClearAllDictionaries()

        For Each item As Generic.KeyValuePair(Of Integer, TcpClient) In ID_Socket_dict
            item.Value.Close()
        Next
        ID_Socket_dict.Clear()
        ID_Username_dict.Clear()
        ID_LoginCount_dict.Clear()
        ID_Verification_dict.Clear()
        ID_ConnetionStartTime_dict.Clear()
    End Sub

    ''' <summary>
    ''' 1. 30/11/2013
    ''' <para>ClearUserDataByName sub: Clear the same username to prevent new duplicated login.</para>
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearUserDataByName(strUserNm As String)
        Dim blFound As Boolean = False                  'stores the result of searching for username
        Dim intCnnID As Integer

        Try
            strUserNm = strUserNm.ToLower
            If ID_Username_dict.Count > 0 Then
                For Each item As KeyValuePair(Of Integer, String) In ID_Username_dict
                    If item.Value.ToLower = strUserNm Then
                        blFound = True
                        intCnnID = item.Key
                        Exit For
                    End If
                Next

                'Condition: if the username duplicated connection has been found
                If blFound Then RemoveUserInfoByID(intCnnID)
            End If

        Catch ex As Exception
            logAlarmMessageAndAddToStatusBox("ClearUserDataByName() Exception: " & ex.Message)
        End Try



    End Sub

#End Region

#Region "Alarm warning label"
    Private Sub lblAlarmWarning_BackColorChanged(sender As Object, e As EventArgs) Handles lblAlarmWarning.BackColorChanged
        lblAlarmWarning.Text = "test alarm"
    End Sub
#End Region

#Region "Structure for WM_COPYDATA"
    Private Structure CopyData
        Dim dwData As IntPtr
        Dim cbData As Integer
        Dim lpData As IntPtr
    End Structure
#End Region

#Region "Delegate for call others"

#Region "Delegate for status box and logging"

    Protected Delegate Sub addTextToStatusBoxCallback(ByVal [text] As String)

    Protected Delegate Sub invokeTraceLogCallback(ByVal [text] As String)
    Protected Delegate Sub logControllerMessageAndAddToStatusBoxCallback(ByVal [text] As String)
    Protected Delegate Sub logAlarmMessageAndAddToStatusBoxCallback(ByVal [text] As String)
    Protected Delegate Sub moveupLinesInStatusBoxCallback()

#End Region

#Region "Delegate for Emergency Alarm Operation"
    Protected Delegate Sub PauseBellTimetableAutomaticallyCallback(ByVal [text] As String)
    Protected Delegate Sub ResumeBellTimetableAutomaticallyCallback(ByVal [text] As String)
    Protected Delegate Sub RunFireAlarmByMobileOrDrillCallback(ByVal [text] As String)
    Protected Delegate Sub RunLockdownAlarmByMobileOrDrillCallback(ByVal [text] As String)
    Protected Delegate Sub RunAllClearByMobileOrDrillCallback(ByVal [text] As String)
    Protected Delegate Sub StopAlarmByMobileUserCallback(ByVal [text] As String)
    Protected Delegate Sub PauseOrResumeBellTimetableByDrillCallback(ByVal [text] As String)
    Protected Delegate Sub PauseBellTimetableAndDrillScheduleAutomaticallyCallback(ByVal [text] As String)
    Protected Delegate Sub ResumeBellTimetableAndDrillScheduleAutomaticallyCallback(ByVal [text] As String)
    Protected Delegate Sub StartFireAlarmCallback()
    Protected Delegate Sub StartLockdownAlarmCallback()
    Protected Delegate Sub StartStopAlarmCallback()
    Protected Delegate Sub StartClearAlarmCallback()

#End Region

#End Region

End Class
