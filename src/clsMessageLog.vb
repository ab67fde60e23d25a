' Appends timestamped messages to per-month log files and deletes old ones. Every TraceLog call
' first rebuilds the three file names from today's month and year and creates any missing folder
' or file, so writing moves to a new file when the month changes. ManageSystemLogfiles instead
' sets the names from a given date, creates those files, then deletes files in each of the three
' folders by their creation time. Failures are shown in message boxes and swallowed instead of
' being thrown.
Imports System.IO

''' <summary>
''' Writes timestamped lines to monthly log files under the root's Log Files folder. The root and
''' file names are Shared, so they follow the last instance that set them.
''' </summary>
Public Class clsMessageLog
    Private Shared str_iBellRootPath As String
    Private Shared strControllerLogFile As String
    Private Shared strAlarmLogFile As String
    Private Shared strSchedulerLogFile As String
    Private Shared ObjWriter As System.IO.StreamWriter
    ''' <summary>
    ''' Leaves the Shared root untouched, so the paths use whatever root an earlier instance set.
    ''' </summary>
    Sub New()

    End Sub
    Sub New(ByVal strRootPath As String)
        str_iBellRootPath = strRootPath
        ' Creates this month's folders and files at once for the new root.
        CheckAndCreateLogFiles()
    End Sub

    Public Sub ModelessDisplayAndLog(ByVal strMessage As String, _
                                     ByVal strLgFileName As String)
        Try
            ' MessageBox.Show blocks until the user closes it, so the message reaches the log only
            ' after that.
            MessageBox.Show(strMessage, "iBell Controller Information")
            TraceLog(strMessage, strLgFileName)
        Catch ex As Exception
            MessageBox.Show("ModelessDisplayAndLog() Exception: " & ex.Message)
        End Try
    End Sub

    Public Sub TraceLog(ByVal strMessage As String, ByVal strLgFileName As String)

        Dim strLogFile As String
        Try
            ' If the folders or files cannot be created, the message is dropped after the error
            ' box.
            If CheckAndCreateLogFiles() Then
                strLogFile = ""
                ' Only these two names are accepted. The scheduler file is created and deleted
                ' here, but TraceLog cannot write to it.
                If strLgFileName = "Controller Plus Log" Then
                    strLogFile = strControllerLogFile
                ElseIf strLgFileName = "Alarm Log" Then
                    strLogFile = strAlarmLogFile
                Else
                    MessageBox.Show("TraceLog() Error: unknown log name: " & strLgFileName)
                    Return
                End If

                ' Append mode adds to the existing file. Each call opens and closes the file, so
                ' no handle is held between messages.
                Using objLogWriter As StreamWriter = New StreamWriter(strLogFile, True)
                    ' The timestamp comes after the message and " - ", in the current culture's
                    ' format.
                    objLogWriter.WriteLine(strMessage & " - " & Now.ToString)
                    objLogWriter.Close()
                End Using

            End If

        Catch ex As Exception
            MessageBox.Show("TraceLog() Exception: " & ex.Message)
        End Try
    End Sub

    Private Function CheckAndCreateLogFiles(Optional ByVal blnForTomorrow As Boolean = False) As Boolean
        Dim blnRtsn As Boolean = False
        Dim strFileDate As String

        Try
            ' When True, the names already set by ManageSystemLogfiles are kept, so the files are
            ' created for that date's month instead of today's.
            If blnForTomorrow = False Then ' it is not for tomorrow's logs
                ' The month is not zero-padded: month 3 gives "-3-" followed by the year.
                strFileDate = "-" & Today.Month & "-" & Today.Year & ".txt"
                strControllerLogFile = str_iBellRootPath & "\Log Files\Controller Plus Log\ControllerPlusLog" & strFileDate
                strAlarmLogFile = str_iBellRootPath & "\Log Files\Alarm Log\AlarmLog" & strFileDate
                strSchedulerLogFile = str_iBellRootPath & "\Log Files\Scheduler Plus Log\SchedulerPlusLog" & strFileDate
            End If

            ' A new folder cannot already hold the file, so the file is created right after the
            ' folder. Otherwise only a missing file is created.
            If Directory.Exists(str_iBellRootPath & "\Log Files\Controller Plus Log") = False Then
                Directory.CreateDirectory(str_iBellRootPath & "\Log Files\Controller Plus Log")
                ObjWriter = File.CreateText(strControllerLogFile)
                ObjWriter.Close()
            Else
                If File.Exists(strControllerLogFile) = False Then
                    ObjWriter = File.CreateText(strControllerLogFile)
                    ObjWriter.Close()
                End If
            End If

            If Directory.Exists(str_iBellRootPath & "\Log Files\Alarm Log") = False Then
                Directory.CreateDirectory(str_iBellRootPath & "\Log Files\Alarm Log")
                ObjWriter = File.CreateText(strAlarmLogFile)
                ObjWriter.Close()
            Else
                If File.Exists(strAlarmLogFile) = False Then
                    ObjWriter = File.CreateText(strAlarmLogFile)
                    ObjWriter.Close()
                End If
            End If

            If Directory.Exists(str_iBellRootPath & "\Log Files\Scheduler Plus Log") = False Then
                Directory.CreateDirectory(str_iBellRootPath & "\Log Files\Scheduler Plus Log")
                ObjWriter = File.CreateText(strSchedulerLogFile)
                ObjWriter.Close()
            Else
                If File.Exists(strSchedulerLogFile) = False Then
                    ObjWriter = File.CreateText(strSchedulerLogFile)
                    ObjWriter.Close()
                End If
            End If

            ' Reached only when all three folders and files exist or were made.
            blnRtsn = True

        Catch ex As Exception
            MessageBox.Show("CheckAndCreateLogFiles() Exception: " & ex.Message)
            Return False
        End Try
        Return blnRtsn
    End Function

    Public Sub ManageSystemLogfiles(ByVal dtDate As Date)
        Dim strFileDate As String

        Try
            'update the global variables
            strFileDate = "-" & dtDate.Month & "-" & dtDate.Year & ".txt"
            ' These Shared names stay on dtDate's month only until the next TraceLog call rebuilds
            ' them from today.
            strControllerLogFile = str_iBellRootPath & "\Log Files\Controller Plus Log\ControllerPlusLog" & strFileDate
            strAlarmLogFile = str_iBellRootPath & "\Log Files\Alarm Log\AlarmLog" & strFileDate
            strSchedulerLogFile = str_iBellRootPath & "\Log Files\Scheduler Plus Log\SchedulerPlusLog" & strFileDate

            ' create tomorrow's logfiles
            CheckAndCreateLogFiles(True)

            If Directory.Exists(str_iBellRootPath & "\Log Files\Scheduler Plus Log") Then
                RemoveOldLogFiles("Log Files\Scheduler Plus Log", dtDate)
            End If

            If Directory.Exists(str_iBellRootPath & "\Log Files\Controller Plus Log") Then
                RemoveOldLogFiles("Log Files\Controller Plus Log", dtDate)
            End If

            If Directory.Exists(str_iBellRootPath & "\Log Files\Alarm Log") Then
                RemoveOldLogFiles("Log Files\Alarm Log", dtDate)
            End If

        Catch ex As Exception
            MessageBox.Show("ManageSystemLogfiles() Exception: " & ex.Message)
        End Try
    End Sub

    Private Sub RemoveOldLogFiles(ByVal strLogFolder As String, _
                                  ByVal dtDate As Date)
        Dim dtmFileCreated As Date
        Dim strLogList() As String
        Dim strFile As String

        Try
            ' The folder argument is relative to the root, so a separator is added between them.
            ' One failed delete ends the pass for the rest of that folder.
            strLogList = Directory.GetFiles(str_iBellRootPath & "\" & strLogFolder)
            If strLogList.Length > 0 Then
                For Each strFile In strLogList
                    ' Age is judged by the file's creation time, not by the month and year in its
                    ' name.
                    dtmFileCreated = File.GetCreationTime(strFile)
                    If dtmFileCreated.Year < dtDate.Year Then
                        ' The age in months counts the years between. Example: created in
                        ' month 5 and dtDate in month 6 of the next year gives 12 * 1 - 5 + 6
                        ' = 13 > 12, so the file is deleted. dtDate in month 5 gives 12, so it
                        ' is kept.
                        If 12 * (dtDate.Year - dtmFileCreated.Year) - dtmFileCreated.Month + dtDate.Month > 12 Then
                            My.Computer.FileSystem.DeleteFile(strFile)
                        End If
                    Else
                        ' Within one year the month difference is at most 11, so this branch never
                        ' deletes. It also covers files created in a later year than dtDate.
                        If dtDate.Month - dtmFileCreated.Month > 12 Then
                            My.Computer.FileSystem.DeleteFile(strFile)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            MessageBox.Show("RemoveOldLogFiles() Exception: " & ex.Message)
        End Try
    End Sub
End Class
