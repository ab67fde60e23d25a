Namespace Global.iBell_Plus_Lib
    ''' <summary>
    ''' A user account of the UserAccount table: name, password and user type.
    ''' </summary>
    Public Class User
        ''' <summary>
        ''' The ID stays 0 until a value is assigned.
        ''' </summary>
        Dim intID As Integer = 0
        ''' <summary>
        ''' The name and password start as empty strings rather than Nothing, so string calls on a
        ''' new instance work, though the setters still accept Nothing.
        ''' </summary>
        Dim strUsername As String = ""
        Dim strPassword As String = ""
        ''' <summary>
        ''' The user type stays -1 until assigned, and its setter stores any integer unchecked.
        ''' </summary>
        Dim intUserType As Integer = -1

        Public Property ID() As Integer
            Get
                Return intID
            End Get
            Set(ByVal Value As Integer)
                intID = Value
            End Set
        End Property

        Public Property Username() As String
            Get
                Return strUsername
            End Get
            Set(ByVal Value As String)
                strUsername = Value
            End Set
        End Property

        Public Property Password() As String
            Get
                Return strPassword
            End Get
            Set(ByVal Value As String)
                ' The password is kept exactly as passed in; this class does not transform it.
                strPassword = Value
            End Set
        End Property

        Public Property UserType() As Integer
            Get
                Return intUserType
            End Get
            Set(ByVal Value As Integer)
                intUserType = Value
            End Set
        End Property

    End Class
End Namespace
