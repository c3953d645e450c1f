''' <summary>
''' Drives an RLC instrument through the base-class exchange. Each method builds a command with its
''' code in byte 1 and its argument in bytes 2 and 3, and query methods decode values from bytes 3
''' to 6 of retMsg. In demo mode nothing is sent: state and speed live only in State and
''' actualSpeed. Speeds travel as tenths. A failed exchange leaves retMsg unchanged, so a query
''' after a failure decodes the previous reply.
''' </summary>
Public Class clsRLC
    Inherits clsTaltezoInstrument

    Enum eState
        Stopped
        MovingRIGHT
        MovingLEFT
        StoppedRight
        StoppedLeft
    End Enum

    ''' <summary>
    ''' Command 0x14 switches the base heater, with argument 0xFF for on and 0 for off; setHeadHeat
    ''' uses command 0x13 the same way.
    ''' </summary>
    Public Sub setBaseHeat(flON As Boolean)
        If flON Then
            msgBytes = New Byte(5) {&H66, &H14, &H0, &HFF, &H0, &H34}
        Else
            msgBytes = New Byte(5) {&H66, &H14, &H0, &H0, &H0, &H34}
        End If

        If flDemoMode = False Then sendReceiveMsg(msgBytes)

    End Sub
    Public Sub setHeadHeat(flON As Boolean)
        If flON Then
            msgBytes = New Byte(5) {&H66, &H13, &H0, &HFF, &H0, &H34}
        Else
            msgBytes = New Byte(5) {&H66, &H13, &H0, &H0, &H0, &H34}
        End If

        If flDemoMode = False Then sendReceiveMsg(msgBytes)
    End Sub

    Public Property actualSpeed As Single
    Private _state As eState

    Public Sub StartMoving()
        setState(eState.MovingRIGHT)
    End Sub
    Public Sub StopMoving()
        If flDemoMode Then actualSpeed = 0
        setState(eState.Stopped)
    End Sub

    ''' <summary>
    ''' Sets speed 33 before moving left; in demo mode the move finishes at once as StoppedLeft with
    ''' speed 0.
    ''' </summary>
    Public Sub ReverseToStartPosition()
        setSpeed(33)
        setState(eState.MovingLEFT)
        If flDemoMode Then
            actualSpeed = 0
            setState(eState.StoppedLeft)
        End If
    End Sub
    ''' <summary>
    ''' Command 0x0A with argument 0xFF selects remote control; setToLocal sends 1 instead.
    ''' </summary>
    Public Sub setToRemote()
        If flDemoMode = False Then
            msgBytes = New Byte(5) {&H66, &HA, &H0, &HFF, &H0, &H34}
            sendReceiveMsg(msgBytes)
        End If
    End Sub

    Public Sub setToLocal()
        If flDemoMode = False Then
            msgBytes = New Byte(5) {&H66, &HA, &H0, &H1, &H0, &H34}
            sendReceiveMsg(msgBytes)
        End If
    End Sub


    Public Property State() As eState
        Get
            Return _state
        End Get
        Set(ByVal value As eState)
            _state = value
        End Set
    End Property

    ''' <summary>
    ''' Outside demo mode the state is only sent, as command 0x12 with 0, 1 or 2 for Stopped,
    ''' MovingRIGHT and MovingLEFT. State changes only when getState reads it back.
    ''' </summary>
    Public Sub setState(newState As eState)
        If flDemoMode Then
            State = newState
        Else
            If newState = eState.Stopped Then
                msgBytes = New Byte(5) {&H66, &H12, &H0, &H0, &H0, &H34}

            ElseIf newState = eState.MovingRIGHT Then
                msgBytes = New Byte(5) {&H66, &H12, &H0, &H1, &H0, &H34}

            ElseIf newState = eState.MovingLEFT Then
                msgBytes = New Byte(5) {&H66, &H12, &H0, &H2, &H0, &H34}

            End If

            sendReceiveMsg(msgBytes)
        End If


    End Sub
    Public Function getState() As eState
        If flDemoMode Then
            Return State
        Else
            msgBytes = New Byte(5) {&H66, &H82, &H0, &H0, &H0, &H34}
            sendReceiveMsg(msgBytes)
            ' Bytes 3 and 4 form a big-endian 16-bit value, reversed for little-endian
            ' BitConverter. Example: 00 02 gives 2, MovingLEFT, while 3 and 4 map to StoppedRight
            ' and StoppedLeft.
            Dim valueBytes As Byte() = New Byte(3) {retMsg(4), retMsg(3), &H0, &H0}
            Dim value As Int32 = System.BitConverter.ToInt32(valueBytes, 0)
            State = CType(value, eState)

            If State = eState.Stopped Then
                actualSpeed = 0
            End If
            Return CType(value, eState)
        End If
    End Function


    Public Sub setSpeed(newSpeed As Double)
        actualSpeed = newSpeed
        If flDemoMode = False Then
            ' Speed is sent in tenths, rounded down, high byte first in bytes 2 and 3: 33 gives
            ' 330 = 0x014A, sent as 01 4A. Only the low 16 bits go out.
            Dim tenths = CInt(Int(10 * newSpeed))

            Dim speed() = BitConverter.GetBytes(tenths)
            msgBytes = New Byte(5) {&H66, &H11, speed(1), speed(0), &H0, &H34}
            sendReceiveMsg(msgBytes)
        End If
        Threading.Thread.Sleep(200)
    End Sub
    Public Function getMinSpeed() As Double

        msgBytes = New Byte(5) {&H66, &H86, &H0, &H0, &H0, &H34}
        If flDemoMode = False Then
            sendReceiveMsg(msgBytes)
            ' Bytes 3-4 are the low word and bytes 5-6 the high word, each high byte first;
            ' getMaxSpeed uses the same layout. Example: 01 F4 00 00 gives 500, returned as 50.0.
            Dim valueBytes As Byte() = New Byte(3) {retMsg(4), retMsg(3), retMsg(6), retMsg(5)}
            Dim minSx As Int32 = System.BitConverter.ToInt32(valueBytes, 0)

            Return minSx / 10
        Else
            Return 0
        End If


    End Function

    Public Function getMaxSpeed() As Double

        msgBytes = New Byte(5) {&H66, &H85, &H0, &H0, &H0, &H34}
        If flDemoMode = False Then
            sendReceiveMsg(msgBytes)
            Dim valueBytes As Byte() = New Byte(3) {retMsg(4), retMsg(3), retMsg(6), retMsg(5)}
            Dim maxSx As Int32 = System.BitConverter.ToInt32(valueBytes, 0)
            Return maxSx / 10
        Else
            Return 0
        End If

    End Function
    Public Function getSpeed() As Double

        If flDemoMode Then
            Return actualSpeed
        Else
            msgBytes = New Byte(5) {&H66, &H81, &H0, &H0, &H0, &H34}
            sendReceiveMsg(msgBytes)
            ' Here bytes 3 to 6 form one big-endian 32-bit value: 00 00 01 4A gives 330, returned
            ' as 33.0.
            Dim valueBytes As Byte() = New Byte(3) {retMsg(6), retMsg(5), retMsg(4), retMsg(3)}
            Dim speedx As Int32 = System.BitConverter.ToInt32(valueBytes, 0)
            Return speedx / 10
        End If

    End Function
End Class
