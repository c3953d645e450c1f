' Finds serial instruments and exchanges fixed-size frames with them: a six-byte command goes out
' and a ten-byte reply comes back. GetInstruments lists serial ports through WMI and opens each
' matching one with setCOMport. It asks that port for its identity with GetIDN and records the
' port and identity in instrumentList. Every exchange passes through sendReceiveMsg, which stamps
' a checksum into the command, writes it and stores an accepted reply in the shared retMsg buffer,
' which callers then decode. flBusy keeps exchanges from overlapping, and each command method
' overwrites the shared msgBytes field before sending it.
Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Management
Imports System.Text
Imports System.Windows

Public Class clsTaltezoInstrument
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub NotifyPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' setCOMport and GetInstruments replace this port rather than reuse it, so a reference taken
    ''' earlier keeps the old, closed port.
    ''' </summary>
    Public serPort As New SerialPort
    Public serPortname As String
    Public flConnected As Boolean = False
    ''' <summary>
    ''' Last accepted ten-byte reply; decoders here and in subclasses read data from fixed offsets,
    ''' mostly bytes 3 to 6.
    ''' </summary>
    Public retMsg(9) As Byte
    ''' <summary>
    ''' In every command built here, byte 0 is 0x66, byte 1 is the command code, bytes 2 and 3 are
    ''' the argument, byte 4 is the checksum slot and byte 5 is 0x34.
    ''' </summary>
    Public msgBytes(5) As Byte
    ''' <summary>
    ''' Set while an exchange runs; a second caller spins for up to 150 ms waiting for it and then
    ''' gives up without sending.
    ''' </summary>
    Public flBusy As Boolean = False
    ''' <summary>
    ''' GetInstruments appends to this list and nothing here clears it, so each call adds to the
    ''' results of earlier calls.
    ''' </summary>
    Public instrumentList As New List(Of InstrumentInfo)

    Dim stw As New Stopwatch

    Public IDN As Integer
    Private _isOldPumpType As Boolean = False
    Public Event needToResetCOM()

    Public Function GetInstruments() As Boolean
        Dim selectedCOM As String
        Dim instrumentFound As Boolean = False
        Dim searcher As New ManagementObjectSearcher("SELECT * FROM Win32_SerialPort")

        For Each m As ManagementObject In searcher.Get()
            Try

                ' Only ports whose WMI description matches the expected USB-serial adapter are
                ' probed. If the property is missing, ToString throws, the message box reports it
                ' and the loop moves on.
                If m.Properties("Description").Value.ToString.Contains("Silicon Labs CP210") Then
                    selectedCOM = m.Properties("DeviceID").Value.ToString
                    serPort = New SerialPort
                    setCOMport(selectedCOM)
                    Dim iDev = GetIDN()
                    ' GetIDN gives 0 when the port did not answer, so only ports that answer are
                    ' listed.
                    If iDev > 0 Then
                        Debug.Print("COM: " & selectedCOM & " IDN:" & iDev)
                        Dim sDev As New InstrumentInfo With {.IDN = iDev, .COM = selectedCOM}
                        instrumentList.Add(sDev)
                        instrumentFound = True
                    End If

                    ' Each probed port is closed again so the chosen one can be reopened later;
                    ' the 300 ms pause separates this close from the next open.
                    serPort.Close()
                    System.Threading.Thread.Sleep(300)
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        Next
        searcher = Nothing
        Return instrumentFound
    End Function


    ''' <summary>
    ''' Closes serPort and replaces it with a new port at 9600 baud, 8 data bits, no parity and one
    ''' stop bit, then opens it. flConnected is set only when Open succeeds. On a failure the error
    ''' is shown and the flag keeps its old value.
    ''' </summary>
    Public Sub setCOMport(portName As String)
        Try
            serPort.Close()
            serPort = New SerialPort

            With serPort
                .Close()
                .BaudRate = 9600
                .DataBits = 8
                .Parity = Parity.None
                .StopBits = StopBits.One
                ' Read throws TimeoutException after 500 ms without data; sendReceiveMsg catches
                ' it and treats the exchange as failed.
                .ReadTimeout = 500

                .PortName = portName

                serPortname = portName
                .Open()
            End With

            flConnected = True

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one six-byte command and waits for a ten-byte reply. Bytes left from an earlier reply
    ''' are discarded before sending. On success retMsg holds the new reply. On timeout, a rejected
    ''' reply or a busy abort, retMsg keeps its previous value.
    ''' </summary>
    Public Sub sendReceiveMsg(msgBytes() As Byte)

        Dim replyLength = 10
        Dim retMsgByteValues(replyLength - 1) As Byte
        Dim readLength As Integer
        Dim retlength As Integer = 0
        Dim bytesRecv As Integer = 0
        Dim bytesTotal As Integer = replyLength

        ' In demo mode only command 16, the identity query, reaches the port; every other command
        ' returns with retMsg unchanged.
        If msgBytes(1) <> 16 And flDemoMode = True Then Exit Sub
        Debug.Print(Now.Hour & ":" & Now.Minute & ":" & Now.Second & ":" & Now.Millisecond & vbTab & Hex(msgBytes(1)))
        Try
            ' The sum includes byte 4, so callers must leave it zero. The low byte of 65536 minus
            ' the sum goes into byte 4, which makes the six bytes add to a multiple of 256.
            ' Example, identity query 66 10 00 00 00 34: sum 170, 65536-170 = 0xFF56, byte 4
            ' becomes 0x56, and 170+86 = 256. The write lands in the caller's array, which is the
            ' shared msgBytes.
            Dim checkSumOrig As Integer = 0
            For i = 0 To msgBytes.Count - 1
                checkSumOrig += msgBytes(i)
            Next

            checkSumOrig = CInt(Math.Pow(2, 16) - checkSumOrig)
            Dim byteList = BitConverter.GetBytes(checkSumOrig)

            msgBytes(4) = byteList(0)
            If flBusy Then Debug.Print("Busy")
            stw.Restart()
            ' Spins instead of sleeping; after 150 ms the command is dropped silently.
            While flBusy
                If stw.ElapsedMilliseconds > 150 Then
                    stw.Stop()
                    Exit Sub
                End If
            End While
            stw.Stop()


            flBusy = True

            If Not serPort.IsOpen Then
                serPort.Open()
            End If
            ' Bytes left from a late earlier reply would otherwise be read as the start of this
            ' reply and shift the ten-byte frame.
            serPort.DiscardInBuffer()
            serPort.Write(msgBytes, 0, 6)
            System.Threading.Thread.Sleep(10)

            ' Read may return fewer bytes than asked for, so the offset advances and the remaining
            ' count shrinks until all ten bytes are in. Each Read can wait up to the 500 ms
            ' timeout.
            Do
                readLength = serPort.Read(retMsgByteValues, bytesRecv, bytesTotal)
                bytesRecv = bytesRecv + readLength
                bytesTotal = bytesTotal - readLength
                retlength += readLength

            Loop While bytesTotal > 0

            If retlength = replyLength Then
                ' A reply byte 1 of 1 means the command was accepted. A rejection of command 26 is
                ' what marks the instrument as the older pump type.
                If retMsgByteValues(1) <> 1 Then 'checksum error
                    Dim s As String = ""
                    For i = 0 To retMsgByteValues.Count - 1
                        s = s & Hex(retMsgByteValues(i)) & " "
                    Next
                    Debug.Print("invalid return message: " & s)
                    If msgBytes(1) = 26 Then isOldPumpType = True
                    flBusy = False
                Else
                    retMsg = retMsgByteValues
                    flBusy = False
                End If

            Else
                Debug.Print("return message length wrong: " & retlength)
            End If

        Catch ex As TimeoutException
            Debug.Print("Timeout" & vbTab & Hex(msgBytes(1)))
            flBusy = False
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            flBusy = False
        End Try
    End Sub
    ''' <summary>
    ''' Writes each byte as two lowercase hex digits followed by a space: {10, 255} gives "0a ff ",
    ''' and Nothing gives an empty string.
    ''' </summary>
    Public Function ByteArrayToString(ba As Byte()) As String
        If ba IsNot Nothing Then
            Dim hex As StringBuilder = New StringBuilder(ba.Length * 2)
            For Each b As Byte In ba
                hex.AppendFormat("{0:x2} ", b)
            Next
            Return hex.ToString()
        Else
            Return ""
        End If


    End Function

    Public Sub ResetCOM()
        Debug.Print("trying to reset")
        msgBytes = New Byte(5) {&H66, &HF0, &H0, &H0, &H0, &H34}
        sendReceiveMsg(msgBytes)
    End Sub

    ''' <summary>
    ''' Builds the identity from reply bytes 3 to 6, each written as two decimal digits. Example:
    ''' 8,0,0,1 becomes "08000001", which is 8000001, listed as RLC Basic. retMsg is cleared first,
    ''' so a port that does not answer gives 0, not an earlier port's identity.
    ''' </summary>
    Public Function GetIDN() As Integer
        msgBytes = New Byte(5) {&H66, &H10, &H0, &H0, &H0, &H34}
        retMsg = New Byte(9) {}
        sendReceiveMsg(msgBytes)

        If retMsg IsNot Nothing Then
            ' The digit string is converted to Integer on assignment. A byte of 100 or more adds
            ' three digits and shifts the later fields.
            IDN = singleByteTostring(retMsg(3)) & singleByteTostring(retMsg(4)) & singleByteTostring(retMsg(5)) & singleByteTostring(retMsg(6))
            Return IDN
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Values below 10 get a leading zero; larger values convert unchanged.
    ''' </summary>
    Private Function singleByteTostring(b As Byte) As String
        If b < 10 Then
            Return "0" & b
        Else
            Return b
        End If
    End Function

    Public Property isOldPumpType As Boolean
        Get
            Return _isOldPumpType
        End Get
        Set(value As Boolean)
            _isOldPumpType = value
        End Set
    End Property
End Class

''' <summary>
''' Pairs a port name with the identity read from it. instrumentType maps 8000001 to 8000004 to RLC
''' models and 6000001 to 6000005 to pumps; any other code gives "?".
''' </summary>
Public Class InstrumentInfo
    Public Property IDN As Integer
    Public Property COM As String
    Public ReadOnly Property instrumentType As String
        Get
            Select Case IDN
                Case 8000001
                    Return "RLC Basic"
                Case 8000002
                    Return "RLC Print"
                Case 8000003
                    Return "RLC Full"
                Case 8000004
                    Return "RLC 3D"
                Case 6000001
                    Return "Standard Pump"
                Case 6000002
                    Return "Jumbo Pump"
                Case 6000003
                    Return "Mammut Pump"
                Case 6000004
                    Return "Costumer Pump"
                Case 6000005
                    Return "Standard 4digit Pump"
                Case Else
                    Return "?"
            End Select
        End Get
    End Property

End Class
