' Finds the database under the root's Database folder, builds an OLE DB connection string for it,
' and loads the settings row into a SystemData object. The root-taking constructor must run first,
' since it fills the Shared paths, the message log and an empty SystemData. RetrieveSystemData
' calls CheckDatabase, which sets the connection string. It then runs the stored query and copies
' the non-null columns into a fresh SystemData that the SystemData property exposes. Errors are
' shown and logged through clsMessageLog instead of being thrown.
Imports System.IO
Imports iBell_Plus_Lib
Imports System.Data.SqlClient
Imports System.Data.OleDb
''' <summary>
''' Holds the database location and the settings row read from it. The paths, connection
''' string, log and settings are Shared, so every instance sees the values set by the last
''' constructor that took a root path.
''' </summary>
Public Class clsSystemInfo
    Shared strAccdbPath As String
    Shared strMdbPath As String
    Shared str_iBellDB_FolderPath As String
    Shared str_iBellDB_ConnectionString As String
    Shared str_iBellRootPath As String
    Shared objMessage As clsMessageLog
    Shared objSystemData As SystemData
    ''' <summary>
    ''' Leaves every Shared value as the last root-taking constructor set it.
    ''' </summary>
    Sub New()

    End Sub

    Sub New(ByVal strRootPath As String)
        str_iBellRootPath = strRootPath
        str_iBellDB_FolderPath = str_iBellRootPath & "\Database"
        strAccdbPath = str_iBellRootPath & "\Database\iBellPlusDB.accdb"
        strMdbPath = str_iBellRootPath & "\Database\iBellPlusDB.mdb"
        str_iBellDB_ConnectionString = ""
        ' Built without a root, so log writes use the root that clsMessageLog's Shared state
        ' already holds.
        objMessage = New clsMessageLog()
        objSystemData = New SystemData()
    End Sub

    Public Function CheckDatabase() As Boolean
        ' A Static local in an instance method keeps one value per instance across calls. It
        ' starts True, so the first failure is reported.
        Static blnPrevRtsn As Boolean = True ' Added on 14-11-2013 to cure the repeating database error
        Dim blnRtsn As Boolean = False
        Try
            blnRtsn = Directory.Exists(str_iBellDB_FolderPath)
            If blnRtsn = False Then
                ' Example: the first call with the folder missing shows the error and stores
                ' False. Later failing calls see False and stay silent. A success sets the flag
                ' back to True, so the next failure is shown again. Both failure checks share this
                ' flag.
                If blnPrevRtsn <> blnRtsn Then
                    blnPrevRtsn = blnRtsn
                    objMessage.ModelessDisplayAndLog("CheckDatabase() Error: Database folder " & str_iBellDB_FolderPath & " was not found.", "Controller Plus Log")
                End If
                Return blnRtsn
            End If
            ' The .accdb file wins when both files exist. Each branch builds the provider string
            ' for its own file type.
            If File.Exists(strAccdbPath) Then
                str_iBellDB_ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strAccdbPath & ";Persist Security Info=False"
                blnRtsn = True
            ElseIf File.Exists(strMdbPath) Then
                str_iBellDB_ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strMdbPath & ";"
                blnRtsn = True
            Else
                If blnPrevRtsn <> blnRtsn Then
                    blnPrevRtsn = blnRtsn
                    objMessage.ModelessDisplayAndLog("CheckDatabase() Error: iBell Database was not found in " & str_iBellDB_FolderPath & " folder.", "Controller Plus Log")
                End If
                ' On failure the connection string keeps the value an earlier successful check
                ' gave it.
                blnRtsn = False
            End If

        Catch ex As Exception
            objMessage.ModelessDisplayAndLog("CheckDatabase() Exception: " & ex.Message, "Controller Plus Log")
            Return False
        End Try
        If blnRtsn Then blnPrevRtsn = True
        Return blnRtsn
    End Function

    Public Function RetrieveSystemData() As Boolean
        Dim blnRtsn As Boolean = False
        ' When the check fails the previous SystemData is kept, so the property still returns the
        ' last loaded values.
        If CheckDatabase() = False Then
            objMessage.ModelessDisplayAndLog("RetrieveSystemData() Error: Retrieving iBell database failed.", "Controller Plus Log")
            Return blnRtsn
        Else
            ' The object is replaced before the query, so after a failed read the property returns
            ' fresh defaults, not earlier values.
            objSystemData = New SystemData()
            Dim objConnection As OleDbConnection
            Dim objCommand As OleDbCommand
            Dim objDataReader As OleDbDataReader
            objConnection = New OleDbConnection(str_iBellDB_ConnectionString)
            objCommand = New OleDbCommand
            objCommand.Connection = objConnection
            ' OLE DB binds parameters by position, so the single integer parameter feeds the
            ' stored query whatever its name.
            objCommand.CommandText = "EXECUTE spGetSystemInfo"
            Dim prmInID As New OleDb.OleDbParameter
            With prmInID
                .ParameterName = "inID"
                .OleDbType = OleDbType.Integer
                .Size = 20
                .Value = 1
            End With
            objCommand.Parameters.Add(prmInID)
            Try
                objConnection.Open()
                objDataReader = objCommand.ExecuteReader
                ' Only the first row is read; any further rows are ignored.
                If objDataReader.HasRows And objDataReader.FieldCount > 0 Then
                    objDataReader.Read()
                    ' Each column is copied only when it is not null. The term year and term
                    ' number fall back to 0, while the other fields keep whatever a new SystemData
                    ' holds.
                    If Not (IsDBNull(objDataReader.Item("Bell_Device_Type"))) Then
                        objSystemData.BellDeviceType = CType(objDataReader.Item("Bell_Device_Type"), Integer)
                    End If
                    If Not (IsDBNull(objDataReader.Item("Alarm_Device_Type"))) Then
                        objSystemData.AlarmDeviceType = CType(objDataReader.Item("Alarm_Device_Type"), Integer)
                    End If
                    If Not (IsDBNull(objDataReader.Item("Relay_Port"))) Then
                        objSystemData.RelayPort = CType(objDataReader.Item("Relay_Port"), String)
                    End If
                    If Not (IsDBNull(objDataReader.Item("Verifying_User"))) Then
                        objSystemData.VerifyingUser = CType(objDataReader.Item("Verifying_User"), Boolean)
                    End If
                    If Not (IsDBNull(objDataReader.Item("Set_Mobile_Alarm"))) Then
                        objSystemData.SetMobileAlarm = CType(objDataReader.Item("Set_Mobile_Alarm"), Boolean)
                    End If
                    If Not (IsDBNull(objDataReader.Item("Default_Term_Year"))) Then
                        objSystemData.DefaultTermYear = CType(objDataReader.Item("Default_Term_Year"), Integer)
                    Else
                        objSystemData.DefaultTermYear = 0
                    End If
                    If Not (IsDBNull(objDataReader.Item("Default_Term"))) Then
                        objSystemData.DefaultTermNo = CType(objDataReader.Item("Default_Term"), Integer)
                    Else
                        objSystemData.DefaultTermNo = 0
                    End If
                    blnRtsn = True
                Else
                    ' No row gives False, with no message shown.
                    blnRtsn = False
                End If
                objDataReader.Close()
                objConnection.Close()
            Catch ex As Exception
                ' The connection is also closed on failure before the error is reported.
                objConnection.Close()
                objMessage.ModelessDisplayAndLog(" RetrieveSystemData() Exception: " & ex.Message, "Controller Plus Log")
                Return False
            End Try
            Return blnRtsn
        End If ' not valid database
    End Function

    Public ReadOnly Property SystemData() As SystemData
        Get
            Return objSystemData
        End Get
    End Property
    Public ReadOnly Property DbFolderPath() As String
        Get
            Return str_iBellDB_FolderPath
        End Get

    End Property
    Public ReadOnly Property DbConnectionString() As String
        Get
            Return str_iBellDB_ConnectionString
        End Get

    End Property
End Class 'clsSystemInfo
