Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Represents one syringe pump. Each command is a six-byte message sent through sendReceiveMsg.
''' Changing a rate or syringe also updates the gradient view and the graph.
''' </summary>
Public Class clsPump
    Inherits clsTaltezoInstrument

    ' Measurements: clsInstrument only comuicates by ascii - the number representation.
    ' as the pumps use hex conversions, a byte array is used instead. I.e. when sending commands,
    ' clsInstrument.message will be ignored.

    Public HasBeenStoppedAtRight = False                            ' used to store the last position of the pump before the gradient.
    ''' <summary>
    ''' Indexed by syrIndex. The list is replaced when pumpTypeIndex is set to 0 or 1.
    ''' </summary>
    Private _syrSize As New List(Of Integer) From {1, 2, 5, 10, 20, 50}   ' the value of index 0 is used. Configured for the RLC pump top = 50 ml, the other 20, bottom = 10. Graduation in syringe of 20 and down only. 50 and 60 have no divisions.
    Private _syrIndex As Integer = 0                                ' the currently selected syringe index
    Private _rate1, _rate2 As Double

    ' for gradient pumps:

    Private _index As Integer ' the index of position in the pump-list
    Private _indexStr As String  ' a writeable string of the index 1, 2, 3 ...
    Private _pumpTypeIndex As Integer ' the pumpType 0 (Taltezo), 1 (jumbo), 2 (mammut), 3 (other), 4 (Taltezo 480). 5?
    Private pumpTypes As String() = {"Standard", "Jumbo", "Mammut", "Costumer Pump", "Standard 4 digit"}
    Private _btnStartStopStr As String = "Start" ' start-stop button label
    Private _state As Integer      ' the state of the system: 0 = stopped, 2 = syringe filling, 1 = pumping?
    Private _actualRate As Single  ' the rate in ml/min actually read from the pump, when the last command is executed
    Private _maxRunTime As Double  ' the maximum runtime (in min) it takes to pump the entire syringe at the given rates
    Private _pumpCol As Brush = Brushes.Green ' pump color when drawing a gradient
    Private _canChangeSyringe As Boolean = True
    Private _canStartStop As Boolean = True
    Private _canFill As Boolean = True

    Public Property syrSize As List(Of Integer)
        Get
            Return _syrSize
        End Get
        Set(value As List(Of Integer))
            _syrSize = value
            NotifyPropertyChanged("syrSize")
        End Set
    End Property

    ''' <summary>
    ''' Rates are clamped to the cap for the new syringe index before that index is stored: 5 mL/min
    ''' for index 0, 10 for any other. Each clamp goes through the rate setter, so it also sends the
    ''' speed and redraws. value must be a valid index into syrSize.
    ''' </summary>
    Public Property syrIndex As Integer
        Get
            Return _syrIndex
        End Get
        Set(value As Integer)
            ' reset rates if it exceeds the new syringe volume:
            If value = 0 Then
                ' smaller syringe. 5 ml max
                If rate1 > 5 Then rate1 = 5
                If rate2 > 5 Then rate2 = 5
            Else
                ' bigger syringe:
                If rate1 > 10 Then rate1 = 10
                If rate2 > 10 Then rate2 = 10
            End If

            _syrIndex = value
            NotifyPropertyChanged("syrIndex")
            ' The syringe volume in mL is sent from the list. For example, index 3 of the default
            ' list sends 10.
            setSyringeType(_syrSize(value))

            If gradientView.isGradient Then gradientView.RedrawGradient()
        End Set
    End Property

    Public Property rate1 As Double
        Get
            Return _rate1
        End Get
        Set(value As Double)

            If syrIndex = 0 Then
                ' 5 ml syringe:
                If value > 5 Then value = 5
            Else
                ' 10 ml syringe
                If value > 10 Then value = 10
            End If

            ' Only rate1 is sent as the running speed; rate2 reaches the pump only as gradient
            ' rate 2.
            setSpeed(value)
            _rate1 = value
            NotifyPropertyChanged("rate1")

            ' change gradientRate for pumps in gradient mode ONLY.
            If gradientView.isGradient Then
                setGradientRate1(value)
            End If
            ' The redraw runs outside gradient mode too, so the gradient canvases must be set
            ' before any rate change.
            gradientView.RedrawGradient()

            ' The right graph scale is 10 when either rate is above 5, otherwise 5.
            If value > 5 Or rate2 > 5 Then
                rightYscaleMax = 10
            Else
                rightYscaleMax = 5
            End If
            mainVM.drawRightYscale()
            mainVM.drawCnvsGraph()
        End Set
    End Property

    Public Property rate2 As Double
        Get
            Return _rate2
        End Get
        Set(value As Double)

            If syrIndex = 0 Then
                ' 5 ml syringe:
                If value > 5 Then value = 5
            Else
                ' 10 ml syringe
                If value > 10 Then value = 10
            End If

            _rate2 = value
            NotifyPropertyChanged("rate2")

            ' change gradientRate for pumps in gradient mode.
            If gradientView.isGradient Then setGradientRate2(value)
            gradientView.RedrawGradient()

            If value > 5 Or rate1 > 5 Then
                rightYscaleMax = 10
            Else
                rightYscaleMax = 5
            End If
            mainVM.drawRightYscale()
            mainVM.drawCnvsGraph()
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the position in the pump list and ignores the stored value. It is -1 when
    ''' this pump is not in the list.
    ''' </summary>
    Public Property Index As Integer
        Get
            Return pump.IndexOf(Me)
        End Get
        Set(value As Integer)
            _index = value
            NotifyPropertyChanged("Index")
        End Set
    End Property
    ''' <summary>
    ''' For example, the third pump with type 1 gives "3 - Jumbo". pumpTypeIndex must lie from 0 to
    ''' 4 for the name lookup.
    ''' </summary>
    Public Property indexStr As String
        Get
            ' returns the index as a string (starting from 1) and the pump-type name
            Return (Index + 1).ToString & " - " & pumpTypes(pumpTypeIndex)
        End Get
        Set(value As String)
            _indexStr = value
            NotifyPropertyChanged("indexStr")
        End Set
    End Property
    ''' <summary>
    ''' Only types 0 and 1 replace the syringe list; any other type keeps the current one. A syringe
    ''' index past the end of the new list moves to its last syringe.
    ''' </summary>
    Public Property pumpTypeIndex As Integer
        Get
            Return _pumpTypeIndex
        End Get
        Set(value As Integer)
            _pumpTypeIndex = value
            NotifyPropertyChanged("pumpTypeIndex")

            ' tests for the pump type to define access to syringe volumes:
            If value = 0 Then
                ' Taltezo: 
                syrSize = New List(Of Integer) From {1, 2, 5, 10, 20}
            ElseIf value = 1 Then
                ' Jumbo:
                syrSize = New List(Of Integer) From {1, 2, 5, 10, 20, 60}
            End If
            If _syrIndex >= _syrSize.Count Then syrIndex = _syrSize.Count - 1

        End Set
    End Property

    Public Property btnStartStopStr As String
        Get
            Return _btnStartStopStr
        End Get
        Set(value As String)
            _btnStartStopStr = value
            NotifyPropertyChanged("btnStartStopStr")
        End Set
    End Property
    Public Property state As Integer
        Get
            Return _state
        End Get
        Set(value As Integer)
            ' status values: 0 = standstill, 1 = rate > 0, 2 = syringe is filling
            ' when status is 2, then the images are read, and the syringeType cannot be changed. So the setSyringe button is disabled in the RLCpump template
            _state = value
        End Set
    End Property
    Public Property actualRate As Single
        Get
            Return _actualRate
        End Get
        Set(value As Single)
            _actualRate = value
        End Set
    End Property
    Public Property maxRunTime As Double
        Get
            Return _maxRunTime
        End Get
        Set(value As Double)
            _maxRunTime = value
        End Set
    End Property
    Public Property pumpColor As Brush
        Get
            Return _pumpCol
        End Get
        Set(value As Brush)
            _pumpCol = value
            NotifyPropertyChanged("pumpColor")
        End Set
    End Property
    Public Property canChangeSyringe As Boolean
        Get
            Return _canChangeSyringe
        End Get
        Set(value As Boolean)
            _canChangeSyringe = value
            NotifyPropertyChanged("canChangeSyringe")
        End Set
    End Property
    Public Property canStartStop As Boolean
        Get
            Return _canStartStop
        End Get
        Set(value As Boolean)
            _canStartStop = value
            NotifyPropertyChanged("canStartStop")
        End Set
    End Property
    Public Property canFill As Boolean
        Get
            Return _canFill
        End Get
        Set(value As Boolean)
            _canFill = value
            NotifyPropertyChanged("canFill")
        End Set
    End Property
    ''' <summary>
    ''' Finds the minutes until the syringe is empty while the rate ramps linearly from rate1 to
    ''' rate2 over gradientDuration D. The volume pumped after t minutes is rate1*t + (rate2 -
    ''' rate1)/(2*D)*t^2, set equal to the syringe volume. With both rates at zero, maxRunTime keeps
    ''' its last value.
    ''' </summary>
    Public Sub calcMaxRuntime()

        ' Finds the runtime before the syrings is empty (for a single pump)
        ' Note: even when both rates are 0, a (new) start time is fixed in "getMessage()", 
        ' which results in max runtime +  time to get the empty syringe to use for the recirculation param.
        ' Still stores a positive time to match the processing time of the recirc. pump

        Dim syrVol As Double

        If rate1 + rate2 > 0 Then
            syrVol = syrSize.Item(syrIndex) ' ml
            ' Equal rates with a positive sum are both above zero, so this divides by a non-zero
            ' rate.
            If rate1 = rate2 Then
                ' constant rate:
                maxRunTime = syrVol / rate1

            Else
                ' solve the equation: syrVol = m * t^2 + talpha*t  for 0<t<grad.dur
                ' = m*t^2 + alpha*t + c 
                ' with:    c = -syrVol
                '          alpha = rate1
                '          m = (rate2-rate1) / (2*gradTime)

                Dim alpha As Double = (rate2 - rate1) / (2 * gradientView.gradientDuration)
                Dim beta As Double = rate1
                Dim C As Double = -syrVol
                ' For example, 10 mL, rate1 1, rate2 3 and D 10 min give alpha 0.1, se 5 and a
                ' root of 6.18 min, since 6.18 + 0.1 * 6.18^2 is 10 mL. The root may exceed the
                ' duration; RedrawGradient only marks an empty point when it is shorter.
                Dim se As Double = Math.Pow(beta, 2) - 4 * alpha * C

                ' se is below zero only for a falling rate whose pumped volume never reaches the
                ' syringe volume at any time. The full duration is stored then, so no empty point
                ' is drawn.
                If se < 0 Then
                    ' the syringe is not fully pumped when the gradientDur is finished:
                    maxRunTime = gradientView.gradientDuration
                Else
                    ' roots:
                    Dim x1 = (-beta + Math.Sqrt(se)) / (2 * alpha)
                    ' With a falling rate alpha is negative, and this gives the smaller positive
                    ' root, the first time the volume is reached. With a rising rate it is the
                    ' only positive root.
                    maxRunTime = x1
                End If
            End If
        End If

    End Sub


    Public Sub setControlMode()
        ' call this when changing from local to remote mode:
        ' keep the 4 bytes
        msgBytes = New Byte() {&H66, &HA, &H0, &HFF, &H0, &H34}
        ' Here the pause comes before the command, whereas the other commands pause after sending.
        System.Threading.Thread.Sleep(200)          ' wait 200 ms
        sendReceiveMsg(msgBytes)
    End Sub
    Public Sub setControlModeScreen()
        ' when moved to the start screen of the pumps
        ' keep the 4 bytes
        msgBytes = New Byte() {&H66, &HA, &H0, &H1, &H0, &H34}
        sendReceiveMsg(msgBytes)

    End Sub
    Public Sub setSpeed(ByVal mlPerMin As Single)
        ' set the pump speed in (X.xx ml/min). Must be converted to 0-99999 scale
        actualRate = mlPerMin

        If flConnected = False Then Exit Sub

        ' The rate is sent in hundredths as an integer, so 2.5 mL/min gives 250. Only the low two
        ' bytes are sent, high byte first, since BitConverter gives the low byte first. The sent
        ' value covers 0 to 65535, which is up to 655.35 mL/min.
        Dim buff As Integer = 100 * mlPerMin ' 0-99 999
        Dim g() As Byte = BitConverter.GetBytes(buff) ' becomes 1, 2, 3, 4

        If g.Count() <> 4 Then Exit Sub


        msgBytes = New Byte() {&H66, &H11, g(1), g(0), &H0, &H34}
        sendReceiveMsg(msgBytes)
        ' Each command is followed by a 200 ms pause before the next one can be sent.
        System.Threading.Thread.Sleep(200)
    End Sub

    Public Sub StartPumping()
        If flConnected = False Then Exit Sub

        msgBytes = New Byte() {&H66, &H12, &H0, &H1, &H0, &H34}
        sendReceiveMsg(msgBytes)
        System.Threading.Thread.Sleep(200)
    End Sub
    Public Sub StopPumping()
        If flConnected = False Then Exit Sub

        msgBytes = New Byte() {&H66, &H12, &H0, &H0, &H0, &H34}
        sendReceiveMsg(msgBytes)
        System.Threading.Thread.Sleep(200)
    End Sub
    Public Sub Retrack()
        ' Retrack 1 mm
        If flConnected = False Then Exit Sub

        msgBytes = New Byte() {&H66, &H12, &H0, &H2, &H0, &H34}
        sendReceiveMsg(msgBytes)
        System.Threading.Thread.Sleep(200)
    End Sub
    Public Function getSN() As Integer

        ' returns the serial number of the pump (which is read from the pump)
        msgBytes = New Byte() {&H66, &HC, &H0, &H0, &H0, &H34}
        sendReceiveMsg(msgBytes)
        ' Reply bytes 3-4 hold the low word and bytes 5-6 the high word, each high byte first.
        ' Reordering them gives the little-endian order BitConverter reads. retMsg must hold at
        ' least 7 bytes.
        Dim ret() As Byte = {retMsg(4), retMsg(3), retMsg(6), retMsg(5)}
        Dim serialNumber As Integer = BitConverter.ToInt32(ret, 0)
        Return serialNumber
    End Function
    ''' <summary>
    ''' col holds two bytes, low byte first as from BitConverter, and they are sent swapped.
    ''' </summary>
    Public Sub setColor(ByVal col() As Byte)
        ' sets the color debth:
        ' to find the correct value for the color convert the dez. value to hex and take the first 2 bytes:
        ' turquoise Hex: BCA0: first byte = A0, 2. byte = BC, dec = 160 and 188
        ' formula? dez = 256 * BCA0 + A0. (1000 0000 0000 0000)
        ' so a vb-byte = &HA0 & &HBC
        ' so a vb-byte needs to be switched

        msgBytes = New Byte() {&H66, &H15, col(1), col(0), &H0, &H34}
        sendReceiveMsg(msgBytes)
        System.Threading.Thread.Sleep(200)
    End Sub
    Public Sub setSyringeType(ByVal mL As Integer)
        ' The volume is sent like the rates, low word only and high byte first, so 20 mL goes as 0
        ' and 20.
        Dim buff() As Byte = BitConverter.GetBytes(mL)
        ' switched [1, 0] in the send byte-array because of the convertion to Hex. See code of 'setColor()'
        If buff.Count() <> 4 Then Exit Sub

        msgBytes = New Byte() {&H66, &H13, buff(1), buff(0), &H0, &H34}
        sendReceiveMsg(msgBytes)
        System.Threading.Thread.Sleep(200)
    End Sub
    Public Function getSyringeType() As Integer


        msgBytes = New Byte() {&H66, &H83, &H0, &H0, &H0, &H34}
        sendReceiveMsg(msgBytes)
        Dim ret() As Byte = {retMsg(4), retMsg(3), retMsg(6), retMsg(5)}
        Dim syringeType As Integer = BitConverter.ToInt32(ret, 0)
        ' The convertion uses the hex word, whereas the dez value is given by a formula, so the return value must be switched
        Return syringeType
    End Function
    Public Function getState() As Integer
        ' check the pump state to continue


        msgBytes = New Byte() {&H66, &H82, &H0, &H0, &H0, &H34}
        sendReceiveMsg(msgBytes)
        Dim ret() As Byte = {retMsg(4), retMsg(3), retMsg(6), retMsg(5)}

        ' Writes the field directly, so the state setter is bypassed.
        _state = BitConverter.ToInt32(ret, 0)
        Return state
    End Function
    Public Function getSpeed() As Single
        msgBytes = New Byte() {&H66, &H81, &H0, &H0, &H0, &H34}
        sendReceiveMsg(msgBytes)
        Dim ret() As Byte = {retMsg(4), retMsg(3), retMsg(6), retMsg(5)}
        ' The reply is in hundredths, so 250 gives 2.5 mL/min.
        Dim hundredths As Single = BitConverter.ToInt32(ret, 0)
        Return (hundredths / 100) ' value in the range of 0.01 - 999, given in ml/min.
    End Function
    Public Sub setRemoteMode()
        msgBytes = New Byte() {&H66, &H14, &H10, &H10, &H0, &H34}
        sendReceiveMsg(msgBytes)
    End Sub
    Public Sub setLocalMode()
        msgBytes = New Byte() {&H66, &H14, &H0, &H10, &H0, &H34}
        sendReceiveMsg(msgBytes)
    End Sub
    Public Sub startGradient()
        msgBytes = New Byte() {&H66, &H16, &H0, &H0, &H0, &H34}
        sendReceiveMsg(msgBytes)
    End Sub
    Public Sub setGradientRate1(ByVal mlPerMin As Double)
        If flConnected = False Then Exit Sub

        ' the gradient rates are stored as integers. Again bitconverted.
        Dim buff As Integer = 100 * mlPerMin
        Dim g() As Byte = BitConverter.GetBytes(buff)

        If g.Count() <> 4 Then Exit Sub

        msgBytes = New Byte() {&H66, &H17, g(1), g(0), &H0, &H34}
        sendReceiveMsg(msgBytes)
        System.Threading.Thread.Sleep(200)
    End Sub
    Public Sub setGradientRate2(ByVal mlPerMin As Double)
        If flConnected = False Then Exit Sub

        ' the gradient rates are stored as integers. Again bitconverted.
        Dim buff As Integer = 100 * mlPerMin
        Dim g() As Byte = BitConverter.GetBytes(buff)

        If g.Count() <> 4 Then Exit Sub

        msgBytes = New Byte() {&H66, &H18, g(1), g(0), &H0, &H34}
        sendReceiveMsg(msgBytes)
        System.Threading.Thread.Sleep(200)
    End Sub
    Public Sub setGradientTime(ByVal duration_sec As Double)
        ' duration in seconds. From 0.1 s to ...
        If isOldPumpType Then Exit Sub
        ' Any exception while converting or sending ends the call and is shown.
        Try

            ' Tenths of a second, truncated, so 300 s gives 3000. As with the rates, only the low
            ' two bytes are sent, which allows up to 6553.5 s.
            Dim buff As Integer = Int(duration_sec * 10)
            Debug.Print("dur int: " & buff)
            Dim g() As Byte = BitConverter.GetBytes(buff)

            If g.Count() <> 4 Then Exit Sub

            msgBytes = New Byte() {&H66, &H19, g(1), g(0), &H0, &H34}
            sendReceiveMsg(msgBytes)
            System.Threading.Thread.Sleep(200)

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    Public Function getGradientRate1() As Point

        msgBytes = New Byte() {&H66, &H1A, &H0, &H0, &H0, &H34}
        sendReceiveMsg(msgBytes)
        System.Threading.Thread.Sleep(200)
        ' Returns the two raw reply bytes as X = byte 3 and Y = byte 4, not as a combined value.
        Return New Point(retMsg(3), retMsg(4))
    End Function
    Public Function getGradientRate2() As Point

        msgBytes = New Byte() {&H66, &H1B, &H0, &H0, &H0, &H34}
        sendReceiveMsg(msgBytes)
        System.Threading.Thread.Sleep(200)

        Return New Point(retMsg(3), retMsg(4))

    End Function

    Public Function getGradientTime() As Point

        msgBytes = New Byte() {&H66, &H1C, &H0, &H0, &H0, &H34}
        sendReceiveMsg(msgBytes)
        System.Threading.Thread.Sleep(200)

        Return New Point(retMsg(3), retMsg(4))

    End Function

End Class
