' Stand-in for the XInput wrapper's XboxController, the game controller (a device). It reads the
' controller's state from the text file that the environment variable XINPUT_STATE names: one line
' of seven integers separated by spaces, in the order of XINPUT_GAMEPAD: buttons, left trigger,
' right trigger, left stick X, left stick Y, right stick X, right stick Y. Without the variable or
' the file, the controller reads at rest.

Namespace J2i.Net.XInputWrapper
    Public Class XboxController
        Private state(6) As Integer

        ''' <summary>
        ''' The index is ignored here and every call returns a new controller with its own state.
        ''' The XInput wrapper instead keeps one controller per player slot, 0 to 3, and returns
        ''' that same object for the same index.
        ''' </summary>
        Public Shared Function RetrieveController(index As Integer) As XboxController
            Return New XboxController()
        End Function

        Public Sub UpdateState()
            Dim stateFile As String = Environment.GetEnvironmentVariable("XINPUT_STATE")
            Dim values(6) As Integer

            If Not String.IsNullOrEmpty(stateFile) AndAlso IO.File.Exists(stateFile) Then
                Dim fields() As String = IO.File.ReadAllText(stateFile).Split(New Char() {" "c, vbTab, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                For i As Integer = 0 To 6
                    values(i) = Integer.Parse(fields(i))
                Next
            End If

            state = values
        End Sub

        Public ReadOnly Property LeftTrigger As Integer
            Get
                Return state(1)
            End Get
        End Property
        Public ReadOnly Property RightTrigger As Integer
            Get
                Return state(2)
            End Get
        End Property
        Public ReadOnly Property LeftThumbStick As Point
            Get
                Return New Point(state(3), state(4))
            End Get
        End Property
        Public ReadOnly Property RightThumbStick As Point
            Get
                Return New Point(state(5), state(6))
            End Get
        End Property

        Public ReadOnly Property IsDPadUpPressed As Boolean
            Get
                Return (state(0) And &H1) <> 0
            End Get
        End Property
        Public ReadOnly Property IsDPadDownPressed As Boolean
            Get
                Return (state(0) And &H2) <> 0
            End Get
        End Property
        Public ReadOnly Property IsDPadLeftPressed As Boolean
            Get
                Return (state(0) And &H4) <> 0
            End Get
        End Property
        Public ReadOnly Property IsDPadRightPressed As Boolean
            Get
                Return (state(0) And &H8) <> 0
            End Get
        End Property
        Public ReadOnly Property IsStartPressed As Boolean
            Get
                Return (state(0) And &H10) <> 0
            End Get
        End Property
        Public ReadOnly Property IsBackPressed As Boolean
            Get
                Return (state(0) And &H20) <> 0
            End Get
        End Property
        Public ReadOnly Property IsLeftStickPressed As Boolean
            Get
                Return (state(0) And &H40) <> 0
            End Get
        End Property
        Public ReadOnly Property IsRightStickPressed As Boolean
            Get
                Return (state(0) And &H80) <> 0
            End Get
        End Property
        Public ReadOnly Property IsLeftShoulderPressed As Boolean
            Get
                Return (state(0) And &H100) <> 0
            End Get
        End Property
        Public ReadOnly Property IsRightShoulderPressed As Boolean
            Get
                Return (state(0) And &H200) <> 0
            End Get
        End Property
        Public ReadOnly Property IsAPressed As Boolean
            Get
                Return (state(0) And &H1000) <> 0
            End Get
        End Property
        Public ReadOnly Property IsBPressed As Boolean
            Get
                Return (state(0) And &H2000) <> 0
            End Get
        End Property
        Public ReadOnly Property IsXPressed As Boolean
            Get
                Return (state(0) And &H4000) <> 0
            End Get
        End Property
        Public ReadOnly Property IsYPressed As Boolean
            Get
                Return (state(0) And &H8000) <> 0
            End Get
        End Property
    End Class
End Namespace
