' Stand-in for the Windows Media Player ActiveX control (AxWMPLib.AxWindowsMediaPlayer), which needs
' COM and Windows. It makes no sound: it writes one line to standard output for each play and stop,
' naming the file, and raises PlayStateChange as the control does (3 playing, 1 stopped), also when a
' play that does not loop comes to its end (the WAV file's length from its header, times playCount).
Namespace Global.AxWMPLib

    Public Class _WMPOCXEvents_PlayStateChangeEvent
        Public newState As Integer

        Public Sub New(ByVal intNewState As Integer)
            newState = intNewState
        End Sub
    End Class

    Public Delegate Sub _WMPOCXEvents_PlayStateChangeEventHandler(ByVal sender As Object, ByVal e As _WMPOCXEvents_PlayStateChangeEvent)

    Public Class AxWindowsMediaPlayer
        Inherits System.Windows.Forms.Control
        Implements System.ComponentModel.ISupportInitialize

        Public Event PlayStateChange As _WMPOCXEvents_PlayStateChangeEventHandler

        Private strURL As String = ""
        Private blnPlaying As Boolean = False
        Private dtPlayStart As Date
        Private WithEvents tmrPlayEnd As New System.Windows.Forms.Timer With {.Interval = 100}
        Private objSettings As New PlayerSettings
        Private objControls As New PlayerControls(Me)

        Public Property OcxState() As System.Windows.Forms.AxHost.State

        Public ReadOnly Property settings() As PlayerSettings
            Get
                Return objSettings
            End Get
        End Property

        Public ReadOnly Property Ctlcontrols() As PlayerControls
            Get
                Return objControls
            End Get
        End Property

        ''' <summary>
        ''' Setting a file starts playing it.
        ''' </summary>
        Public Property URL() As String
            Get
                Return strURL
            End Get
            Set(ByVal Value As String)
                StopPlaying()
                strURL = Value
                If String.IsNullOrEmpty(Value) Then Return
                blnPlaying = True
                dtPlayStart = Now
                Console.WriteLine("Media player: playing " & strURL)
                tmrPlayEnd.Start()
                RaiseEvent PlayStateChange(Me, New _WMPOCXEvents_PlayStateChangeEvent(3))
            End Set
        End Property

        Public Sub close()
            StopPlaying()
            strURL = ""
        End Sub

        Friend Sub StopPlaying(Optional ByVal strHow As String = "stopped ")
            tmrPlayEnd.Stop()
            If Not blnPlaying Then Return
            blnPlaying = False
            Console.WriteLine("Media player: " & strHow & strURL)
            RaiseEvent PlayStateChange(Me, New _WMPOCXEvents_PlayStateChangeEvent(1))
        End Sub

        Private Sub tmrPlayEnd_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrPlayEnd.Tick
            If objSettings.blnLoop Then Return
            If Now.Subtract(dtPlayStart).TotalSeconds >= WavSeconds(strURL) * Math.Max(1, objSettings.playCount) Then
                StopPlaying("finished ")
            End If
        End Sub

        ''' <summary>
        ''' The length of a PCM WAV file: the data chunk's size over the byte rate.
        ''' </summary>
        Private Shared Function WavSeconds(ByVal strFile As String) As Double
            Try
                Dim bytes() As Byte = System.IO.File.ReadAllBytes(strFile)
                Dim intByteRate As Integer = BitConverter.ToInt32(bytes, 28)
                Dim intPos As Integer = 12
                While intPos + 8 <= bytes.Length
                    Dim intSize As Integer = BitConverter.ToInt32(bytes, intPos + 4)
                    If System.Text.Encoding.ASCII.GetString(bytes, intPos, 4) = "data" Then Return intSize / intByteRate
                    intPos += 8 + intSize + (intSize And 1)
                End While
            Catch ex As Exception
            End Try
            Return 0
        End Function

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class PlayerSettings
        Friend blnLoop As Boolean = False

        Public Property playCount() As Integer = 1

        Public Sub setMode(ByVal strMode As String, ByVal blnValue As Boolean)
            If strMode = "loop" Then blnLoop = blnValue
        End Sub
    End Class

    Public Class PlayerControls
        Private objPlayer As AxWindowsMediaPlayer

        Friend Sub New(ByVal objOwner As AxWindowsMediaPlayer)
            objPlayer = objOwner
        End Sub

        Public Sub [stop]()
            objPlayer.StopPlaying()
        End Sub
    End Class
End Namespace
