Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.Security.Cryptography

Partial Public Class fenlaLio
    Inherits Form

    ' ---------------------------------------------------------------------------------------------
    ' Description: The server code which starts server, accepts connection from android(tablet, mobile or laptop) device.
    '   - After starting the controller on a PC, client (android) devcies with correct port number and IP address
    '     can connect to the server and start an alarm. 
    '   - To connect to the server, both device and PC must be connected to the same network. 
    ' Modificatios:
    '       Ver 1.00.005 Aug 2014 - a server class added to handcle all server functionalities
    ' -----------------------------------------------------------------------------------------------

#Region "Bell and audio alarm data"

    Private Function LoadAlarmDataByDeviceTypeAndSetNameList(Optional blnReloadAlarmNameList As Boolean = False) As Boolean
        ' the alarm name list is always loaded on the first call
        Static blnForceToLoadData As Boolean = True

        Dim blnResult As Boolean = False

        ' Identifier of bell alarms
        Dim blnIsBellAlarm = False

        Try
            Dim objConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection(strDbConnectionString)

            ' Create an OleDbCommand object and set its properties.
            Dim objOLECommand As OleDb.OleDbCommand

            objOLECommand = New OleDb.OleDbCommand

            objOLECommand.Connection = objConnection
            objOLECommand.CommandText = "EXECUTE spGetAllAlarms"

            Try
                objConnection.Open()

                blnDatabaseIsAccessible = True

                Select Case intAlarmDeviceType
                    Case 1
                        blnIsBellAlarm = True
                        ltBellAlarmNames = New List(Of String)
                        ltBellAlarmNamePattern = New List(Of BellAlarmNamePattern)
                        lblSelectOtherAlarm.Text = "Click to select other bell alarm below:"
                    Case 2
                        blnIsBellAlarm = False
                        ltAudioAlarmNames = New List(Of String)
                        ltAlarmAudioSettings = New List(Of AlarmAudioSettings)
                        lblSelectOtherAlarm.Text = "Click to select other audio alarm below:"
                    Case 3
                        blnIsBellAlarm = False
                        ltBellAlarmNames = New List(Of String)
                        ltAudioAlarmNames = New List(Of String)
                        ltBellAlarmNamePattern = New List(Of BellAlarmNamePattern)
                        ltAlarmAudioSettings = New List(Of AlarmAudioSettings)
                        lblSelectOtherAlarm.Text = "Click to select other alarm below:"
                End Select

                blnFireAlarmIsSetup = False
                blnLockdownAlarmIsSetup = False
                blnAllClearIsSetup = False

                Dim objOLEDataReader As OleDb.OleDbDataReader
                Dim blnSetting_Adopted As Boolean = False

                objOLEDataReader = objOLECommand.ExecuteReader()

                If objOLEDataReader.HasRows And objOLEDataReader.FieldCount > 0 Then
                    Dim strAlarmName As String = ""
                    Dim strAlarmPattern As String = ""
                    Dim blnBellAlarmValue As Boolean = True

                    While objOLEDataReader.Read
                        ' Get the value of field
                        If Not IsDBNull(objOLEDataReader("IsBell_Alarm")) Then
                            strAlarmName = objOLEDataReader("Alarm_Name")
                            blnSetting_Adopted = objOLEDataReader("Settings_Adopted")
                            strAlarmPattern = objOLEDataReader("Alarm_Pattern")

                            If intAlarmDeviceType = 1 Then  ' this is bell alarm
                                If objOLEDataReader("IsBell_Alarm") = blnBellAlarmValue Then ' this is bell alarm
                                    ltBellAlarmNamePattern.Add(New BellAlarmNamePattern(strAlarmName, strAlarmPattern))
                                    Select Case strAlarmName
                                        Case "Fire"
                                            blnFireAlarmIsSetup = True  'prepare to set up the Fire button
                                        Case "Lockdown"
                                            blnLockdownAlarmIsSetup = True  'prepare to set up the Lockdown button
                                        Case "All Clear"
                                            blnAllClearIsSetup = True  'prepare to set up the All Clear button
                                        Case Else
                                            ltBellAlarmNames.Add(strAlarmName)
                                    End Select
                                End If
                            ElseIf intAlarmDeviceType = 2 Then   ' audio bell alarm
                                If objOLEDataReader("IsBell_Alarm") <> blnBellAlarmValue Then  'this is audio alarm
                                    ltAlarmAudioSettings.Add(New AlarmAudioSettings(strAlarmName, strAlarmPattern))

                                    Select Case strAlarmName
                                        Case "Fire"
                                            blnFireAlarmIsSetup = True  'prepare to set up the Fire button
                                        Case "Lockdown"
                                            blnLockdownAlarmIsSetup = True  'prepare to set up the Lockdown button
                                        Case "All Clear"
                                            blnAllClearIsSetup = True  'prepare to set up the All Clear button
                                        Case Else
                                            ltAudioAlarmNames.Add(strAlarmName)
                                    End Select
                                End If
                            ElseIf intAlarmDeviceType = 3 Then    '==== for covering all alarms

                                If objOLEDataReader("IsBell_Alarm") = blnBellAlarmValue Then ' this is bell alarm
                                    ltBellAlarmNamePattern.Add(New BellAlarmNamePattern(strAlarmName, strAlarmPattern))
                                    If strAlarmName <> "Fire" And strAlarmName <> "Lockdown" And strAlarmName <> "All Clear" Then
                                        ltBellAlarmNames.Add(strAlarmName)
                                    End If
                                Else   '   audio bell alarm
                                    ltAlarmAudioSettings.Add(New AlarmAudioSettings(strAlarmName, strAlarmPattern))
                                    Select Case strAlarmName
                                        Case "Fire"
                                            blnFireAlarmIsSetup = True  'prepare to set up the Fire button
                                        Case "Lockdown"
                                            blnLockdownAlarmIsSetup = True  'prepare to set up the Lockdown button
                                        Case "All Clear"
                                            blnAllClearIsSetup = True  'prepare to set up the All Clear button
                                        Case Else
                                            ltAudioAlarmNames.Add(strAlarmName)
                                    End Select
                                End If
                            End If
                        End If
                    End While

                    objOLEDataReader.Close()
                    objConnection.Close()

                    If blnForceToLoadData Or blnReloadAlarmNameList Or Not blnSetting_Adopted Then
                        lstboxAlarmNames.Items.Clear()  ' erase previous data

                        ' set up alarm names list
                        Dim ltAlarmNames As List(Of String)

                        If intAlarmDeviceType = 1 Then
                            ltAlarmNames = ltBellAlarmNames
                        ElseIf intAlarmDeviceType = 3 Then
                            ltAlarmNames = ltAudioAlarmNames.Union(ltBellAlarmNames).ToList()
                        Else
                            ltAlarmNames = ltAudioAlarmNames
                        End If
                        If ltAlarmNames.Count > 0 Then
                            For Each strAlarmNames In ltAlarmNames
                                lstboxAlarmNames.Items.Add(strAlarmNames)
                                lstboxAlarmNames.Sorted = True  ' sort alarm names in ascending order
                            Next
                        End If
                    End If

                    If lstboxAlarmNames.Items.Count > 0 Then
                        btnStartAlarm.Enabled = True

                    Else
                        btnStartAlarm.Enabled = False
                    End If

                    If blnFireAlarmIsSetup Then
                        btnFire.Text = "Fire"
                        btnFire.Enabled = True
                    Else
                        btnFire.Text = "X Fire"
                        btnFire.Enabled = False
                    End If

                    If blnLockdownAlarmIsSetup Then
                        btnLockdown.Text = "Lockdown"
                        btnLockdown.Enabled = True
                    Else
                        btnLockdown.Text = "X Lockdown"
                        btnLockdown.Enabled = False
                    End If

                    If blnForceToLoadData Then
                        blnForceToLoadData = False
                        logControllerMessageAndAddToStatusBox("Alarm data is updated.")
                    End If

                    grpboxAlarmOptions.Visible = True

                    txtboxWarningOnAlarmAndDrill.Visible = False

                    blnResult = True

                Else
                    objConnection.Close()

                    strMessage = "No alarm settings are available."

                    lblSelectOtherAlarm.Text = strMessage

                    logControllerMessageAndAddToStatusBox(strMessage)
                    objLog.TraceLog(strMessage, "Alarm Log")

                    txtboxWarningOnAlarmAndDrill.Visible = True
                    grpboxAlarmOptions.Visible = False

                    If lstboxAlarmNames.Items.Count <= 0 Then
                        btnStartAlarm.Enabled = False
                    End If

                    Return False
                End If

            Catch ex As Exception
                objConnection.Close()
                blnDatabaseIsAccessible = False
                logControllerMessageAndAddToStatusBox("LoadAlarmDataByDeviceTypeAndSetNameList() Exception: " & ex.Message)
                Return False
            End Try

            If intAlarmDeviceType <> 3 Then
                blnResult = ResetAlarmSettingsAdoptedInDB(blnIsBellAlarm)
            Else
                ' 3 is All alarm types
                blnResult = ResetAlarmSettingsAdoptedInDB(True)
                blnResult = ResetAlarmSettingsAdoptedInDB(False) And blnResult
            End If

            DisplayAndLogStatus()

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* LoadAlarmDataByDeviceTypeAndSetNameList() Exception: " & ex.Message)
        End Try

        Return blnResult

    End Function

    Private Function ResetAlarmSettingsAdoptedInDB(blnIsBellAlarmDevice As Boolean) As Boolean
        Dim objConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection(strDbConnectionString)
        ' Create an OleDbCommand object and set its properties.
        Dim objOLECommand As New OleDb.OleDbCommand

        '-- reset the setting_adopted to False when a user made changes.
        objOLECommand.Connection = objConnection
        objOLECommand.CommandText = "EXECUTE spUpdateAlarmAdoptedByType"

        '-- apply where condition
        ' Parameter 1: Is_Bell_Alarm
        Dim inAlarmTypeParameter As New OleDb.OleDbParameter With
        {
            .ParameterName = "inIsBellAlarm",
            .OleDbType = OleDb.OleDbType.Boolean,
            .Size = 10,
            .Value = blnIsBellAlarmDevice
        }
        objOLECommand.Parameters.Add(inAlarmTypeParameter)

        ' Parameter 2: Setting_Adopted
        Dim inSettingAdoptedParameter As New OleDb.OleDbParameter With
        {
            .ParameterName = "inSettingsAdopted",
            .OleDbType = OleDb.OleDbType.Boolean,
            .Size = 10,
            .Value = True
        }

        objOLECommand.Parameters.Add(inSettingAdoptedParameter)

        ' Parameter 3: UpdateDate
        Dim inUpdateDateParameter As New OleDb.OleDbParameter With
            {
                .ParameterName = "inUpdateDate",
                .OleDbType = OleDb.OleDbType.Date,
                .Size = 20,
                .Value = System.DateTime.Today.Date
            }

        objOLECommand.Parameters.Add(inUpdateDateParameter)
        '-- End set parameter

        Try
            objConnection.Open()
            objOLECommand.ExecuteNonQuery()
            objConnection.Close()

        Catch ex As Exception
            objConnection.Close()
            lstboxStatus.Items.Add("* Error: updating Settings_Adopted failed.")
            lstboxStatus.Items.Add("Please ensure Alarm datatable is closed.")

            logControllerMessageAndAddToStatusBox("* UpdateAlarmAdoptedInDB() Exception: " & ex.Message & " when open Alarm datatable for updating Settings_Adopted.")
            Return False
        End Try

        Return True

    End Function


    Private Function GetAudioAlarmSettingsByName(strName As String)

        Dim objAlarmSettings As Object = New Object()

        Try
            For Each objAudioAlarm As AlarmAudioSettings In ltAlarmAudioSettings
                If objAudioAlarm.Name.ToLower = strName.ToLower Then
                    objAlarmSettings = objAudioAlarm
                End If
            Next

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* GetAudioAlarmSettingsByName() Exception: " & ex.Message)
        End Try

        Return objAlarmSettings

    End Function

#End Region

#Region "Writeing data to status box with invokation"
    ' These routine can be called from any thread because they use Control.Invoke to 
    ' add an item to ListBox from the UI thread.  

    Protected Sub addTextToStatusBox(strMessage As String)
        If blnControllerIsClosing Then
            Exit Sub
        End If

        If lstboxStatus.InvokeRequired Then
            Dim d As New addTextToStatusBoxCallback(AddressOf addTextToStatusBox)
            Me.Invoke(d, New Object() {strMessage})

        Else
            lstboxStatus.Items.Add(strMessage)
            lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
            moveupLinesInStatusBox()
        End If
    End Sub


    Protected Sub logControllerMessageAndAddToStatusBox(strMessage As String)
        If blnControllerIsClosing Then
            Exit Sub
        End If

        If lstboxStatus.InvokeRequired Then
            Dim d As New logControllerMessageAndAddToStatusBoxCallback(AddressOf logControllerMessageAndAddToStatusBox)
            Me.Invoke(d, New Object() {strMessage})

        Else
            If Not String.IsNullOrEmpty(strMessage) Then
                lstboxStatus.Items.Add(strMessage)
                lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
                moveupLinesInStatusBox()

                objLog.TraceLog(strMessage, "Controller Plus Log")
            End If

        End If
    End Sub


    Protected Sub logAlarmMessageAndAddToStatusBox(strMessage As String)
        If blnControllerIsClosing Then
            Exit Sub
        End If

        If lstboxStatus.InvokeRequired Then
            Dim d As New logAlarmMessageAndAddToStatusBoxCallback(AddressOf logAlarmMessageAndAddToStatusBox)
            Me.Invoke(d, New Object() {strMessage})

        Else
            lstboxStatus.Items.Add(strMessage)
            lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
            moveupLinesInStatusBox()

            objLog.TraceLog(strMessage, "Alarm Log")
        End If
    End Sub

    Protected Sub moveupLinesInStatusBox()
        If lstboxStatus.InvokeRequired Then
            Dim d As New moveupLinesInStatusBoxCallback(AddressOf moveupLinesInStatusBox)
            Me.Invoke(d, New Object() {})

        Else

            ' Manage Status Bar to remove numerous lines due to animation.
            Try
                If lstboxStatus.Items.Count > 120 Then
                    Dim intCount As Integer
                    intCount = lstboxStatus.Items.Count - 1
                    Dim blnCountNow As Boolean = True
                    While blnCountNow
                        lstboxStatus.Items.Remove(lstboxStatus.Items.Item(0))

                        intCount = intCount - 1
                        If intCount < 60 Then
                            blnCountNow = False
                        End If
                    End While
                End If

                'move the scroll bar automatically to the lastest line of the status box.
                If lstboxStatus.Items.Count > 10 Then
                    lstboxStatus.TopIndex = lstboxStatus.Items.Count - 3
                End If

            Catch ex As Exception
                objLog.TraceLog("moveupLinesInStatusBox() Exception: " & ex.Message, "Controller Plus Log")
            End Try
        End If

    End Sub

    Protected Sub invokeTraceLog(strMessage As String)
        If lstboxStatus.InvokeRequired Then
            Dim d As New invokeTraceLogCallback(AddressOf invokeTraceLog)
            Me.Invoke(d, New Object() {strMessage})

        Else
            objLog.TraceLog(strMessage, "Alarm Log")
        End If
    End Sub

#End Region

#Region "Initialise an alarm and alarm server"
    'commands for Fire alarm
    Protected Sub StartFireAlarm()
        blnIsMobileAlarmUser = True
        RunFireAlarmByMobileOrDrill()
    End Sub

    'Commands for Lockdown alarm
    Protected Sub StartLockdownAlarm()
        blnIsMobileAlarmUser = True
        RunLockdownAlarmByMobileOrDrill()
    End Sub

    Protected Sub StartStopAlarm()
        blnIsMobileAlarmUser = True
        StopAlarmByMobileUser()
    End Sub

    Protected Sub StartClearAlarm()
        blnIsMobileAlarmUser = True
        blnIsMobileAllClearRequest = True
        RunAllClearByMobileOrDrill()
    End Sub

#End Region

#Region "Start and Exit Server"

    Private Sub bgwWorkerOnServer_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgwWorkerOnServer.DoWork
        StartMobileAlarmServer()
    End Sub

    Private Sub StartMobileAlarmServer()
        ' TcpListener class provides simple methods that
        ' listen for and accept incoming connection requests
        ' in block mode; that is, call will block until connection request is available 
        ' and is ready to be processed.

        ' The listener will listen on the port
        Dim objListener As TcpListener = New TcpListener(localAddr, intcstPort)

        ' Client connection
        Dim objClient As TcpClient
        Dim intRandomNumberID As Integer = 0
        Dim myReadBuffer() As Byte
        Dim strMyCompleteMessage() As String
        Dim strDataReceived As String = ""
        Dim strMessageToSave As String = ""
        Dim intUserCode As Integer = -1
        Dim strDataType As String = ""
        Dim strClientMessage As String = ""
        Dim strUserName As String = ""

        ' start data store data object. Note all open requests need to store at the same place.
        dsData = New DataStore

        '-- Start listner
        objListener.Start()

        ' this is to notify users connections have been made
        logAlarmMessageAndAddToStatusBox(strcstStartServerNote)
        objLog.TraceLog(strcstStartServerNote, "Controller Plus Log")

        ' -- need a loop. When server is running wait for connection request.
        Do

            Try
                ' need to include condition to ensure still have connection
                If Not blnIsMobileAlarmSet Then
                    ' stop listening
                    objListener.Stop()
                    objListener = Nothing

                    ' need to carefully close all connection safety
                    CloseClientSocketsAndClearAllDictionaries()
                    logAlarmMessageAndAddToStatusBox(">> Mobile Alarm Server is exited.")
                    Exit Do
                End If

                ReDim myReadBuffer(10024)
                intRandomNumberID = 0
                intUserCode = 0

                ' the question is to whether I will require increased client.
                objClient = objListener.AcceptTcpClient

                'again close connections if uses stop alarm server
                If Not blnIsMobileAlarmSet Then
                    SendMessage(objClient, strcstInfoServerStopped)
                    logAlarmMessageAndAddToStatusBox(">> Mobile Alarm Server is exited...")

                    ' stop listening
                    objListener.Stop()
                    objListener = Nothing

                    ' need to carefully close all connection safety
                    CloseClientSocketsAndClearAllDictionaries()
                    Exit Do
                End If

                ' Get a stream object for reading and writing from client object
                ntwkStream = objClient.GetStream
                ' A client that sends nothing is given up after 5 seconds, so others are served.
                ntwkStream.ReadTimeout = 5000

                If ntwkStream.CanRead Then
                    ' Read the stream into a byte.
                    ' Output stream to encoded byte and convert to string to get message.

                    Dim intBytesRead As Integer = ntwkStream.Read(myReadBuffer, 0, myReadBuffer.Length)

                    ' Need to break the string into multiple strings. First parameter for the individual operations. We should be
                    ' looking for 2 responses which represent the Login name and the password.
                    strDataReceived = System.Text.Encoding.ASCII.GetString(myReadBuffer, 0, intBytesRead)

                    If String.IsNullOrEmpty(strDataReceived) Then Continue Do

                    ' need to extract proper message
                    Dim intMessageEnd As Integer = strDataReceived.IndexOf("$")
                    If intMessageEnd < 0 Then
                        SendMessage(objClient, strcstInvalidRequest)
                        logAlarmMessageAndAddToStatusBox("StartMobileAlarmServer() Error: Invalid client message.")
                        Continue Do
                    End If

                    strMessageToSave = strDataReceived.Substring(0, intMessageEnd)

                    strMyCompleteMessage = Split(strMessageToSave, "|")

                    If strMyCompleteMessage.Length = 3 Then

                        strDataType = strMyCompleteMessage(0)

                        'a series of empty space is saved in string array set: strMyCompleteMessage() 
                        If String.IsNullOrEmpty(strDataType) Then
                            SendMessage(objClient, strcstInvalidRequest)
                            logAlarmMessageAndAddToStatusBox("Invalid client message: " & strMessageToSave)
                            GoTo BreakAllLoopsInCurrentThread
                        End If

                        'get second parameter of client message
                        strClientMessage = strMyCompleteMessage(1)
                        If String.IsNullOrEmpty(strClientMessage) Then
                            SendMessage(objClient, strcstInvalidRequest)
                            logAlarmMessageAndAddToStatusBox("Invalid client message: " & strMessageToSave)
                            GoTo BreakAllLoopsInCurrentThread
                        End If

                        Select Case strDataType
                            Case "Login"    'login info and authentication is handled in iBell_Plus_Login.vb

                                Dim strLoginParts() As String = Split(strClientMessage, "&")

                                If strLoginParts.Length <> 2 Then
                                    SendMessage(objClient, strcstInvalidRequest)
                                    logAlarmMessageAndAddToStatusBox("* StartMobileAlarmServer() Error: Invalid login format.")
                                    GoTo BreakAllLoopsInCurrentThread
                                End If

                                ' position 0 = the user name.
                                strUserName = strLoginParts(0)

                                ' generate user code
                                Dim bytRandom(3) As Byte
                                Using objRandomGenerator As New RNGCryptoServiceProvider
                                    objRandomGenerator.GetBytes(bytRandom)
                                End Using
                                intRandomNumberID = CInt(BitConverter.ToUInt32(bytRandom, 0) Mod 2147483647UI) + 1

                                addTextToStatusBox(">> Processing login request from user: " & strUserName & "  with ID: " & intRandomNumberID)

                                'store connected client information with a unique key
                                dsData.Store(strClientMessage, intRandomNumberID, objClient)

                                ' -- start a new thread to process this connection
                                Dim thrProcessLoginInfo = New Thread(AddressOf Me.processLoginInfo)
                                thrProcessLoginInfo.Start()

                            Case strcstAlarmOption
                                'note client stores connection ID and will alway send back with the alarm request

                                'the connectionID is stored in the third segment of the string array
                                intUserCode = strMyCompleteMessage(2)

                                Try
                                    If Not isConnectionValid(intUserCode) Then
                                        SendMessage(objClient, strcstInfoSessionEnded)
                                        logAlarmMessageAndAddToStatusBox("An alarm request was rejected for connection exit of the connection with ID: " & intUserCode)
                                        GoTo BreakAllLoopsInCurrentThread

                                    ElseIf Not isConnectionAuthorised(intUserCode) Then
                                        SendMessage(objClient, strcstInfoUnauthorisedConnection)
                                        logAlarmMessageAndAddToStatusBox("An alarm request was rejected for verification failure of the connection with ID: " & intUserCode)
                                        GoTo BreakAllLoopsInCurrentThread

                                    ElseIf isConnectionTimeout(intUserCode) Then
                                        SendMessage(objClient, strcstConnectionTimeout)
                                        logAlarmMessageAndAddToStatusBox("An alarm request was rejected for session timeout of the connection with ID: " & intUserCode)
                                        GoTo BreakAllLoopsInCurrentThread

                                    Else
                                        'cache the connection
                                        dsData.Store(strClientMessage, intUserCode, objClient)

                                        ' -- start a new thread to process this connection
                                        Dim thrProcessAlarmInfo = New Thread(AddressOf Me.processAlarmInfo)
                                        thrProcessAlarmInfo.Start()

                                    End If

                                Catch ex As Exception
                                    logAlarmMessageAndAddToStatusBox("StartMobileAlarmServer(): Exception 1: " & ex.Message)
                                End Try

                            Case strcstLogoutText
                                ' change a connection status to logout state
                                intUserCode = strMyCompleteMessage(2)

                                Try
                                    processLogoutRequest(intUserCode)
                                Catch ex As Exception

                                    logAlarmMessageAndAddToStatusBox("StartMobileAlarmServer() Exception 2: " & ex.Message)
                                End Try

                            Case Else
                                'store and handle message like "info"
                                SendMessage(objClient, strcstInvalidRequest)
                                logAlarmMessageAndAddToStatusBox("StartMobileAlarmServer() Error: invalid data type: " & strDataType)
                        End Select
                    Else
                        SendMessage(objClient, strcstInvalidRequest)
                        logAlarmMessageAndAddToStatusBox("StartMobileAlarmServer() Error: Invalid client message: " & strMessageToSave)
                        Continue Do ' message format has not been setup correctly, skip operation
                    End If

BreakAllLoopsInCurrentThread:   ' without this, repeated writing of the same server message to the same connection caused clogging

                Else
                    logAlarmMessageAndAddToStatusBox("* StartMobileAlarmServer() Error: the client stream is not readable.")
                End If

            Catch ex As Exception
                objLog.TraceLog("StartMobileAlarmServer(): Exception 2: " & ex.Message, "Alarm Log")
                logAlarmMessageAndAddToStatusBox("StartMobileAlarmServer() Exception 3: " & ex.Message)
            End Try

        Loop

    End Sub

#End Region

#Region "Sent message to client"

    ' this is server class.  It sent data to the client
    ' The client sends and receives messages with a Stream. 

    ' 1. client stream connects to 2. server 3. server stream and gets server response

    ' 4. client operates using this stream also before sending the message back to the server.
    Private Sub SendMessage(objSocket As TcpClient, strMessage As String)

        'check connection
        If Not objSocket.Connected Then
            logAlarmMessageAndAddToStatusBox("SendMessage() Error: the socket is not connected.")
            Exit Sub
        End If

        Dim myNetworkStream As NetworkStream = objSocket.GetStream
        If Not myNetworkStream.CanWrite Then
            logAlarmMessageAndAddToStatusBox("SendMessage() Error: the stream cannot write.")
            Exit Sub
        End If

        Dim SendBytes() As Byte

        Try

            ' encode the message before sending it.
            SendBytes = System.Text.Encoding.ASCII.GetBytes(strMessage)


            ' this is the client network stream
            myNetworkStream.Write(SendBytes, 0, SendBytes.Length)

            ' need to ensure the flush.
            myNetworkStream.Flush()

            ' at this point, the message gets to the client device, which has to accept the connection,
            ' check the message, and write a reply 

        Catch ex As Exception
            logAlarmMessageAndAddToStatusBox("SendMessage() Exception: " & ex.Message)
        End Try
        Return

    End Sub

#End Region

End Class
