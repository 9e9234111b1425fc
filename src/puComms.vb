''' <summary>
''' Frames bootloader records over one shared serial port at 230400 baud. A record is a raw 42 start
''' byte, then length, type, address low and high, data and a checksum, each escaped so 42 and 27
''' never appear raw; CommsRxRecord finds the raw 42, undoes the escape and checks the sum.
''' CommsInit must run first; while the port is closed, sends do nothing, polls read zero and reads
''' throw. Most errors are swallowed into empty arrays or silent non-sends.
''' </summary>
Module puComms
    Public CommsPort As System.IO.Ports.SerialPort
    Public PortName As String
    Dim RxQuote As Boolean = False
    ''' <summary>
    ''' Running checksum of the record being sent; CommsTxRecord seeds it and CommsTxChar updates
    ''' it, so records must not be built interleaved.
    ''' </summary>
    Dim TxCheck As Integer

    Public Function CommPortOpen() As Boolean
        Try
            If CommsPort IsNot Nothing AndAlso CommsPort.IsOpen Then
                Return True
            End If
        Catch ex As Exception

        End Try

        Return False
    End Function

    Public Sub CommsClose()
        If CommPortOpen() Then
            Try
                CommsPort.Close()
            Catch ex As Exception

            End Try
        End If
        CommsPort = Nothing
    End Sub

    Public Sub CommsInit(ByVal CommPort As String)

        CommsClose()

        Try
            ' The object is assigned before Open, so if Open fails CommsPort stays a closed
            ' instance, CommPortOpen reports False and PortName keeps its old value.
            CommsPort = New System.IO.Ports.SerialPort(CommPort, 230400)
            CommsPort.Open()
            PortName = CommPort
        Catch ex As Exception

        End Try

    End Sub

    Public Function CommsRxReady() As Integer
        If CommPortOpen() Then
            Return CommsPort.BytesToRead
        End If

        Return 0
    End Function

    Public Function CommsRxByte() As Byte
        Dim RetVal As Integer = 0

        If CommPortOpen() = True Then
            Try
                Dim StartTime As Date
                StartTime = Now

                ' Waits up to 5 seconds for a byte, then throws "Rx Timeout" to the caller. With
                ' no open port it throws "Port closed" at once.
                While CommsPort.BytesToRead = 0
                    Dim CurTime As Date
                    Dim Diff As TimeSpan

                    CurTime = Now
                    Diff = CurTime.Subtract(StartTime)

                    If Diff.TotalSeconds >= 5 Then
                        Throw New Exception("Rx Timeout")
                    End If
                End While
                RetVal = CommsPort.ReadByte()
            Catch ex As Exception
                Throw (ex)
            End Try
        Else
            Throw New Exception("Port closed")
        End If

        Return CByte(RetVal)
    End Function

    Public Sub CommsTxByte(ByVal C As Byte)
        Dim TxBuf(0) As Byte

        TxBuf(0) = C

        If CommPortOpen() = True Then
            Try
                CommsPort.Write(TxBuf, 0, 1)
            Catch ex As Exception

            End Try
        End If
    End Sub

    Public Sub CommsTxChar(ByVal C As Byte)
        Dim SpecialCharFlag As Integer = 0
        ' 42 starts a frame and 27 escapes, so both go out as 27 then the value plus 64: 42
        ' becomes 27,106.
        Select Case C
            Case 42, 27
                SpecialCharFlag = 1
        End Select

        If SpecialCharFlag = 1 Then
            CommsTxByte(27)
            CommsTxByte(CByte(C + 64))
        Else
            CommsTxByte(C)
        End If
        TxCheck = TxCheck - C
        TxCheck = TxCheck And &HFF

    End Sub

    Public Sub CommsTxRecord(ByVal RecType As Byte, ByVal Addr As UInt16, Optional ByVal Data() As Byte = Nothing)
        Try
            Dim DataCnt As Integer

            CommsTxByte(42)
            ' Each char then subtracts its unescaped value mod 256, making the last char 77 minus
            ' the sum: length 0, type 3, address 0 sends 74, and 0+3+0+0+74 is 77 at the receiver.
            TxCheck = 77

            If Data IsNot Nothing Then
                ' Over 255 data bytes, CByte throws after the start byte; the catch hides it, so
                ' only that byte goes out.
                CommsTxChar(CByte(Data.Length))
            Else
                CommsTxChar(0)
            End If

            CommsTxChar(RecType)
            CommsTxChar(CByte(Addr And &HFF))
            CommsTxChar(CByte(Addr \ 256))

            If Data IsNot Nothing Then
                For DataCnt = 0 To Data.Length - 1
                    CommsTxChar(Data(DataCnt))
                Next
            End If
            CommsTxChar(CByte(TxCheck))

        Catch ex As Exception

        End Try
    End Sub

    Public Function CommsRxChar() As Byte
        Dim RetVal As Byte

        RetVal = CommsRxByte()
        If RetVal = 27 Then
            RetVal = CommsRxByte()
            RetVal = CByte(RetVal - 64)
        End If

        Return RetVal
    End Function

    Public Function CommsRxRecord() As Byte()
        Dim RecType As Byte = 0
        Dim Loop2 As Integer
        Dim RetBuf() As Byte
        Dim RetCheck As Integer

        Try
            ' Skips bytes until a raw 42 frame start. Only the receive timeout or a closed port ends
            ' this wait.
            While RecType <> 42
                RecType = CommsRxByte()
            End While

            ' This first char is the data length N; N+4 more follow, so the array holds type,
            ' address low, address high, N data bytes and the checksum.
            RecType = CommsRxChar()
            ReDim RetBuf(RecType + 3)
            RetCheck = RecType
            For Loop2 = 0 To RecType + 3
                RetBuf(Loop2) = CommsRxChar()
                RetCheck = RetCheck + RetBuf(Loop2)
                RetCheck = RetCheck And &HFF
            Next

            ' Any timeout, closed port or bad escape lands in the catch and also returns the empty
            ' array.
            If RetCheck = 77 Then
                Return RetBuf
            End If
        Catch ex As Exception

        End Try

        Return (New Byte() {})
    End Function

    ''' <summary>
    ''' Sends a bootloader command as a record of type Cmd at address 0.
    ''' </summary>
    Public Sub CommsSendFlashPacket(ByVal Cmd As Byte, ByVal Data() As Byte)
        CommsTxRecord(Cmd, 0, Data)
    End Sub

    ''' <summary>
    ''' Waits up to Timeout milliseconds for an answer to start, then reads its record. The first
    ''' byte is the answer code. Nothing in time, or a failed check, returns an empty array.
    ''' </summary>
    Public Function CommsGetFlashPacket(ByVal Timeout As Integer) As Byte()
        Dim StartTime As Date = Now

        ' Busy-polls; a closed port waits the full Timeout. Once a byte arrives, CommsRxRecord may
        ' wait 5 seconds per byte beyond it.
        While CommsRxReady() = 0
            If Now.Subtract(StartTime).TotalMilliseconds >= Timeout Then
                Return (New Byte() {})
            End If
        End While

        Return CommsRxRecord()
    End Function

    Public Sub FindPrime()

    End Sub
End Module
