Imports System.Reflection
Imports System.Threading
Imports fenlaLio

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The main window started just behind the licence check, the way the Load handler goes on after
''' ValidateLicenseAndActivation, in an install folder of its own. It answers the message boxes and
''' login dialogs that the controller shows, in the order given to Answer.
''' </summary>
Public Class Controller
    Implements IDisposable

    Const AllMembers As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    Public ReadOnly Form As Global.fenlaLio.fenlaLio
    Public ReadOnly Root As String
    ''' <summary>Texts of the message boxes shown, in order.</summary>
    Public ReadOnly Seen As New List(Of String)
    ''' <summary>What the media-player stand-in wrote.</summary>
    Public ReadOnly Output As New StringWriter
    Private ReadOnly Replies As New Queue(Of String)
    Private ReadOnly Answered As New HashSet(Of Form)
    Private WithEvents Answerer As New System.Windows.Forms.Timer With {.Interval = 50}
    Private LastLogin As Form, SeenAtLastLogin As Integer

    Public Sub New()
        Root = Path.Combine(Path.GetTempPath(), "ibell-" & Guid.NewGuid().ToString("N"))
        Dim strBin As String = AppDomain.CurrentDomain.BaseDirectory
        For Each strFolder In {"Audio Files", "Image Files"}
            Directory.CreateDirectory(Path.Combine(Root, strFolder))
            For Each strFile In Directory.GetFiles(Path.Combine(strBin, strFolder))
                File.Copy(strFile, Path.Combine(Root, strFolder, Path.GetFileName(strFile)))
            Next
        Next
        Console.SetOut(Output)
        Answerer.Start()

        Form = New Global.fenlaLio.fenlaLio()
        GetType(Form).GetEvent("Load").RemoveEventHandler(Form, [Delegate].CreateDelegate(GetType(EventHandler), Form, "fenlaLioPlus_Load"))
        ' What the Load handler sets before the licence check.
        [Set]("str_iBellRoot", Root)
        [Set]("strTrafficLightImageFolderPath", Root & "\Image Files")
        [Set]("intOperationStatus", -1)
        [Set]("objLog", New clsMessageLog(Root))
        [Set]("objSystemInfo", New clsSystemInfo(Root))
        Form.Show()
        Pump(100)
    End Sub

    Public Function [Get](ByVal strName As String) As Object
        Dim p As PropertyInfo = GetType(Global.fenlaLio.fenlaLio).GetProperty(strName, AllMembers)
        If p IsNot Nothing Then Return p.GetValue(Form)
        Return GetType(Global.fenlaLio.fenlaLio).GetField(strName, AllMembers).GetValue(Form)
    End Function

    Public Sub [Set](ByVal strName As String, ByVal objValue As Object)
        GetType(Global.fenlaLio.fenlaLio).GetField(strName, AllMembers).SetValue(Form, objValue)
    End Sub

    Public Function [Call](ByVal strName As String, ParamArray args() As Object) As Object
        Try
            Return GetType(Global.fenlaLio.fenlaLio).GetMethod(strName, AllMembers).Invoke(Form, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Public Function Ctl(Of T As Control)(ByVal strName As String) As T
        Return CType([Get](strName), T)
    End Function

    Public Function Status() As String
        Return String.Join(vbLf, Ctl(Of ListBox)("lstboxStatus").Items.Cast(Of Object))
    End Function

    Public Function Log(Optional ByVal strLog As String = "Controller Plus Log") As String
        Dim strFolder As String = Path.Combine(Root, "Log Files", strLog)
        Return String.Join(vbLf, Directory.GetFiles(strFolder).Select(Function(f) File.ReadAllText(f)))
    End Function

    ''' <summary>
    ''' Replies for the next dialogs: "Yes", "No" or "OK" for a message box; "user/password" or
    ''' "Cancel" for a login dialog. A message box with no reply waiting gets OK, else No.
    ''' </summary>
    Public Sub Answer(ParamArray strReplies() As String)
        For Each s In strReplies
            Replies.Enqueue(s)
        Next
    End Sub

    Private Sub Answerer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Answerer.Tick
        Dim f As Form = Application.OpenForms.Cast(Of Form).LastOrDefault()
        If f Is Nothing OrElse Not f.Visible Then Return
        If f.GetType().Name = "MessageBoxForm" AndAlso Answered.Add(f) Then
            Seen.Add(CStr(f.GetType().GetField("msgbox_text", AllMembers).GetValue(f)))
            Dim buttons = CType(f.GetType().GetField("buttons", AllMembers).GetValue(f), Button()).Where(Function(b) b IsNot Nothing).ToList()
            Dim strWant As String = If(Replies.Count > 0 AndAlso buttons.Any(Function(b) b.Text.Replace("&", "") = Replies.Peek()), Replies.Dequeue(), If(buttons.Any(Function(b) b.Text = "OK"), "OK", "No"))
            buttons.First(Function(b) b.Text.Replace("&", "") = strWant).PerformClick()
        ElseIf TypeOf f Is fclsLoginControllerPlus AndAlso (f IsNot LastLogin OrElse Seen.Count > SeenAtLastLogin) Then
            LastLogin = f
            SeenAtLastLogin = Seen.Count
            Dim strReply As String = If(Replies.Count > 0, Replies.Dequeue(), "Cancel")
            Dim controls = f.Controls.Cast(Of Control).ToDictionary(Function(c) c.Name)
            If strReply.Contains("/") Then
                controls("txtboxUsername").Text = strReply.Split("/"c)(0)
                controls("txtboxPassword").Text = strReply.Split("/"c)(1)
                CType(controls("btnLogin"), Button).PerformClick()
            Else
                CType(controls("btnCancel"), Button).PerformClick()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the window's messages and timers for a while.
    ''' </summary>
    Public Shared Sub Pump(ByVal intMilliseconds As Integer)
        Dim dtEnd As Date = Now.AddMilliseconds(intMilliseconds)
        Do
            Application.DoEvents()
            Thread.Sleep(10)
        Loop While Now < dtEnd
    End Sub

    ''' <summary>
    ''' Runs the window's messages and timers until the condition holds, or the time is up.
    ''' </summary>
    Public Shared Function PumpUntil(ByVal condition As Func(Of Boolean), Optional ByVal intMilliseconds As Integer = 15000) As Boolean
        Dim dtEnd As Date = Now.AddMilliseconds(intMilliseconds)
        Do Until condition()
            If Now > dtEnd Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        [Set]("blnControllerIsClosing", True)
        [Call]("StopAllTimersAndAudioPlayersForCloseController")
        Answerer.Stop()
        If Not Form.IsDisposed Then
            CType([Get]("iBellControllerIcon"), NotifyIcon).Dispose()
            Form.Close()
            Form.Dispose()
        End If
        Console.SetOut(New StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True})
        Try
            Directory.Delete(Root, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
