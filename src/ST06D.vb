' Drives a device over a serial line using Modbus RTU-style frames. The class is itself the serial
' port, set to 38400 baud 8N1 in its constructor, and it offers register reads (function 3), coil
' reads (function 1) and single-coil writes (function 5). Each exchange takes the Busy flag,
' builds an eight-byte request, appends the CRC with CRC16, sends it, and then polls Ack_Byte
' until CRC_Return accepts a reply or the retries run out; the DataReceived handler fills
' Ack_Byte. ALM holds the outcome of the last exchange or port error. The shared Simulation flag
' makes opening and every exchange succeed without using the port.
Imports System.IO.Ports
Imports System.Diagnostics
Imports System.Math
Imports System.Threading
Public Class ST06D
    Inherits SerialPort
#Region " Enums "
    ''' <summary>
    ''' Modbus function codes. ReadData, ReadBit and WriteBit write 3, 1 and 5 into the frame as
    ''' literals rather than reading them from here.
    ''' </summary>
    Public Enum FunctionCode As Byte
        Read = &H3
        ReadBit = &H1
        WritebBit = &H5
    End Enum
    ''' <summary>
    ''' Start addresses, sent big-endian in bytes 2 and 3 of each request. PV entries step by two,
    ''' while TC and the PC entries step by one.
    ''' </summary>
    Public Enum CommandCode As UInt16
        TV = &H0
        PV1 = &H2
        PV2 = &H4
        PV3 = &H6
        PV4 = &H8
        PV5 = &HA
        PV6 = &HC
        TC = &HA
        PC1 = &HB
        PC2 = &HC
        PC3 = &HD
        PC4 = &HE
        PC5 = &HF
        PC6 = &H10
    End Enum
    ''' <summary>
    ''' Value field of a function 5 request: under Modbus, FF00 switches the coil on and 0 switches
    ''' it off.
    ''' </summary>
    Public Enum EnType As UInt16
        Invalid = &H0
        valid = &HFF00
    End Enum
#End Region

#Region " Variables "

    Public Shared Property Interval As Integer = 100
    ''' <summary>
    ''' Number of 1 ms polls per attempt while waiting for a valid reply, so the default waits about
    ''' one second after the Delay sleep.
    ''' </summary>
    Public Shared Property ReturnDelay As Integer = 1000
    Public Shared Property Count As Int16
    ''' <summary>
    ''' Extra attempts after the first: the retry loops run from 0 to RepeatCount, so the default of
    ''' 1 sends each request up to twice.
    ''' </summary>
    Public Shared Property RepeatCount As UInt16 = 1
    ''' <summary>
    ''' Shared by all instances: when set, opening, closing and every exchange return at once
    ''' without using the port.
    ''' </summary>
    Public Shared Property Simulation As Boolean
    ''' <summary>
    ''' Reply buffer, sized by each exchange method to the exact reply length and filled only by
    ''' MyDataReceived; CRC_Return reads it while the sender polls.
    ''' </summary>
    Protected Friend Ack_Byte() As Byte
#End Region

#Region " Properites "
    ''' <summary>
    ''' Spin-lock flag that allows one exchange at a time: 1 while a request is in flight, 0 when
    ''' free, switched with Interlocked.Exchange.
    ''' </summary>
    Public Busy As Integer
    ''' <summary>
    ''' Alarm flag set by port errors, open failures and failed exchanges, and cleared by a
    ''' successful open or exchange.
    ''' </summary>
    Public ALM As Boolean
    Protected Friend St As New Stopwatch
    Public RunTime As Integer

#End Region
    ''' <summary>
    ''' Fixes the line to 38400 baud, 8 data bits, no parity and one stop bit; PortName is not set
    ''' here.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        BaudRate = 38400
        DataBits = 8
        Parity = Parity.None
        StopBits = StopBits.One

        ' The handlers take no parameters, which VB's relaxed delegate conversion allows for these
        ' event signatures.
        AddHandler MyBase.DataReceived, AddressOf MyDataReceived
        AddHandler MyBase.ErrorReceived, AddressOf MyErrorReceived
    End Sub
    ''' <summary>
    ''' Computes the Modbus CRC-16 (start FFFF, reflected polynomial A001) over every byte except
    ''' the last two and stores it in those two, low byte first. The local names are swapped:
    ''' HighestDataByte holds the register's low half, which takes in each data byte, and
    ''' LowestDataByte holds the high half. An eight-byte request thus gets the CRC of bytes 0 to 5
    ''' in bytes 6 and 7. An array shorter than two bytes fails on the index and returns False.
    ''' </summary>
    Public Shared Function CRC16(ByRef data() As Byte) As Boolean

        Try

            Dim HighestDataByte As Byte = &HFF
            Dim LowestDataByte As Byte = &HFF
            Dim tem As Byte
            Dim LSB As Integer
            Const CRC16H As Byte = &HA0

            Const CRC16L As Byte = &H1
            For x As Integer = 0 To data.Length - 3
                HighestDataByte = HighestDataByte Xor data(x)
                For LSB = 0 To 7
                    tem = LowestDataByte
                    Dim tem1 As Byte = HighestDataByte
                    ' Shift the 16-bit register right: both halves halve, and the high half's old
                    ' bit 0 moves into bit 7 of the low half below.
                    LowestDataByte = LowestDataByte \ 2
                    HighestDataByte = HighestDataByte \ 2
                    If (tem And &H1) = &H1 Then
                        HighestDataByte = HighestDataByte Or &H80
                    End If
                    ' If the register's old bit 0 was set, XOR in A001, split as A0 on the high
                    ' half and 01 on the low half.
                    If (tem1 And &H1) = &H1 Then
                        LowestDataByte = LowestDataByte Xor CRC16H
                        HighestDataByte = HighestDataByte Xor CRC16L
                    End If
                Next
            Next
            data(data.Length - 1) = LowestDataByte
            data(data.Length - 2) = HighestDataByte
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Checks a reply's trailing CRC with the same calculation as CRC16 and, on a match, unpacks
    ''' the data into words. Ack_Byte(2) is the byte count of a function 1 or 3 reply, and the data
    ''' starts at index 3. On a CRC mismatch or an exception it returns False and leaves Data as it
    ''' was.
    ''' </summary>
    Public Shared Function CRC_Return(ByVal Ack_Byte() As Byte, ByRef Data() As Bit16_Base) As Boolean

        Try

            Dim HighestDataByte As Byte = &HFF
            Dim LowestDataByte As Byte = &HFF
            Dim tem As Byte
            Dim LSB As Integer
            Const CRC16H As Byte = &HA0
            Const CRC16L As Byte = &H1
            For x As Integer = 0 To Ack_Byte.Length - 3
                HighestDataByte = HighestDataByte Xor Ack_Byte(x)
                For LSB = 0 To 7
                    tem = LowestDataByte
                    Dim tem1 As Byte = HighestDataByte
                    LowestDataByte = LowestDataByte \ 2
                    HighestDataByte = HighestDataByte \ 2
                    If (tem And &H1) = &H1 Then
                        HighestDataByte = HighestDataByte Or &H80
                    End If
                    If (tem1 And &H1) = &H1 Then
                        LowestDataByte = LowestDataByte Xor CRC16H
                        HighestDataByte = HighestDataByte Xor CRC16L
                    End If
                Next
            Next
            If Ack_Byte(Ack_Byte.Length - 1) = LowestDataByte And
                Ack_Byte(Ack_Byte.Length - 2) = HighestDataByte Then
                ' Every data byte lands in a word, two a word, the first one high: 12 data bytes
                ' give 6 words, and the 3 coil bytes of 24 coils give 2, the last one's low byte 0.
                Dim lenth As Byte = (Ack_Byte(2) + 1) \ 2
                Data = New Bit16_Base((lenth - 1)) {}
                For i As Integer = 0 To Data.Length - 1 '轉為int
                    Data(i).By(1) = Ack_Byte(i * 2 + 3)
                    ' The guard on the byte count stops an odd count from reading the first CRC
                    ' byte into the last word's low half.
                    If i * 2 + 1 < Ack_Byte(2) Then Data(i).By(0) = Ack_Byte(i * 2 + 4)
                Next
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Validates only the trailing CRC, for replies with no data to unpack, such as the echo of a
    ''' function 5 write.
    ''' </summary>
    Public Shared Function CRC_Return(ByVal Ack_Byte() As Byte) As Boolean

        Try

            Dim HighestDataByte As Byte = &HFF
            Dim LowestDataByte As Byte = &HFF
            Dim tem As Byte
            Dim LSB As Integer
            Const CRC16H As Byte = &HA0
            Const CRC16L As Byte = &H1
            For x As Integer = 0 To Ack_Byte.Length - 3
                HighestDataByte = HighestDataByte Xor Ack_Byte(x)
                For LSB = 0 To 7
                    tem = LowestDataByte
                    Dim tem1 As Byte = HighestDataByte
                    LowestDataByte = LowestDataByte \ 2
                    HighestDataByte = HighestDataByte \ 2
                    If (tem And &H1) = &H1 Then
                        HighestDataByte = HighestDataByte Or &H80
                    End If
                    If (tem1 And &H1) = &H1 Then
                        LowestDataByte = LowestDataByte Xor CRC16H
                        HighestDataByte = HighestDataByte Xor CRC16L
                    End If
                Next
            Next
            If Ack_Byte(Ack_Byte.Length - 1) = LowestDataByte And
                Ack_Byte(Ack_Byte.Length - 2) = HighestDataByte Then

                Return True

            Else
                Return False
            End If


        Catch ex As Exception
            Return False
        End Try
    End Function

#Region " Events "

    ''' <summary>
    ''' Runs on a secondary thread, as SerialPort raises DataReceived there. It reads only when
    ''' exactly Ack_Byte.Length bytes are waiting. A reply that arrives in pieces is therefore read
    ''' on the event after its last byte, and a buffer holding more than that is not read.
    ''' Exceptions, including Ack_Byte not yet being allocated, are swallowed.
    ''' </summary>
    Private Sub MyDataReceived()
        Try
            If BytesToRead = Ack_Byte.Length Then
                Read(Ack_Byte, 0, BytesToRead)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Any serial error latches the alarm; only a later successful open or exchange clears it.
    ''' </summary>
    Private Sub MyErrorReceived()
        Me.ALM = True
    End Sub


#End Region

#Region " Methods "

    ''' <summary>
    ''' Reopens the port from a clean state: an open port is closed first, and Busy is reset to 0 so
    ''' that a flag left set cannot block later exchanges. Any failure to open sets ALM and returns
    ''' False.
    ''' </summary>
    Public Function SerialPort_Open() As Boolean

        Try
            If ST06D.Simulation = True Then
                Return True
            End If
            If Me.IsOpen Then
                Me.Close()
            End If
            Interlocked.Exchange(Me.Busy, 0)
            Me.Open()
            Me.ALM = False
            Return True
        Catch ex As Exception
            Me.ALM = True
            Return False
        End Try

    End Function
    Public Sub SerialPort_Close()

        Try
            If ST06D.Simulation = True Then
                Exit Sub
            End If
            If Me.IsOpen Then
                Me.Close()
            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Reads Count 16-bit registers starting at Fun with function 3 and returns them as words in
    ''' ReturnData. Addr is zero-based and goes out as Addr + 1, so Addr 255 overflows the byte and
    ''' ends in the catch with ALM set. A closed port returns False without touching ALM. In
    ''' simulation ReturnData becomes Count*2 default words.
    ''' </summary>
    Public Function ReadData(Addr As Byte, Fun As CommandCode, Count As UInt16, ByRef ReturnData() As Bit16_Base, Optional Delay As Integer = 5) As Boolean
        Dim B(7) As Byte '傳送資料
        Dim Res As Boolean
        Try
            If ST06D.Simulation = True Then '模擬傳送
                ReDim ReturnData(Count * 2 - 1)
                Return True
            End If
            If Me.IsOpen Then '確定開啟成功
                ' Exchange sets Busy to 1 and returns the old value, so only the caller that sees
                ' 0 proceeds; others sleep 1 ms and retry.
                While Interlocked.Exchange(Me.Busy, 1) <> 0
                    System.Threading.Thread.Sleep(1)
                End While
                ' A function 3 reply is address, function, byte count, 2*Count data bytes and two
                ' CRC bytes: for Count 6 the upper bound 16 gives the 17 bytes MyDataReceived
                ' waits for.
                ReDim Ack_Byte(Count * 2 + 4) '設置返回值大小
                B(0) = Addr + 1
                B(1) = &H3  'Function Code 3
                Dim data As New Bit16_Base
                data.U = Fun
                ' Address and count go high byte first, By(1) being the high byte as CRC_Return
                ' also uses it.
                B(2) = data.By(1)
                B(3) = data.By(0)
                data.U = Count
                B(4) = data.By(1)
                B(5) = data.By(0)
                If CRC16(B) = False Then '計算CRC16
                    Return False '計算出錯
                End If

                ' Each attempt clears the buffer so a stale reply cannot pass the CRC check,
                ' flushes both port buffers, sends, waits Delay ms and polls up to ReturnDelay
                ' times at 1 ms; after the last of RepeatCount+1 attempts fails, ALM is set.
                For i As Integer = 0 To ST06D.RepeatCount

                    Array.Clear(Ack_Byte, 0, Ack_Byte.Length)
                    Me.DiscardInBuffer()
                    Me.DiscardOutBuffer()
                    Me.Write(B, 0, B.Length) '發送資料給設備
                    System.Threading.Thread.Sleep(Delay)
                    For ii As Integer = 0 To ST06D.ReturnDelay - 1
                        If CRC_Return(Ack_Byte, ReturnData) Then
                            Res = True
                            Exit For
                        End If
                        System.Threading.Thread.Sleep(1)
                    Next
                    If Res = True Then
                        Exit For
                    ElseIf i = ST06D.RepeatCount Then

                        Me.ALM = True
                        Return False
                    End If
                Next

                Me.ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Me.ALM = True
            Return False
        Finally
            ' Runs on every exit path, including the early returns and exceptions.
            Interlocked.Exchange(Me.Busy, 0)
        End Try
    End Function
    ''' <summary>
    ''' Same exchange as ReadData with function 1; the reply carries one data byte per 8 coils, and
    ''' its bytes are unpacked as words (16 coils give one word, the first 8 coils in the high byte).
    ''' </summary>
    Public Function ReadBit(Addr As Byte, Fun As CommandCode, Count As UInt16, ByRef ReturnData() As Bit16_Base, Optional Delay As Integer = 5) As Boolean
        Dim B(7) As Byte '傳送資料
        Dim Res As Boolean
        Try
            If Simulation = True Then '模擬傳送
                ' In simulation ReturnData gets Count elements, one per coil, not the word count a
                ' real reply produces.
                ReDim ReturnData(Count - 1)
                Return True
            End If
            If Me.IsOpen Then '確定開啟成功
                While Interlocked.Exchange(Busy, 1) <> 0
                    System.Threading.Thread.Sleep(1)
                End While
                ' Reply of 3 header bytes, one byte per 8 coils rounded up, and 2 CRC bytes: 24
                ' coils give upper bound 3+4 = 7, an 8-byte reply.
                ReDim Ack_Byte((Count + 7) \ 8 + 4) '設置返回值大小
                B(0) = Addr + 1
                B(1) = &H1   'Function Code 1
                Dim data As New Bit16_Base
                data.U = Fun
                B(2) = data.By(1)
                B(3) = data.By(0)
                data.U = Count
                B(4) = data.By(1)
                B(5) = data.By(0)
                If CRC16(B) = False Then '計算CRC16
                    Return False '計算出錯
                End If

                For i As Integer = 0 To ST06D.RepeatCount

                    Array.Clear(Ack_Byte, 0, Ack_Byte.Length)
                    Me.DiscardInBuffer()
                    Me.DiscardOutBuffer()
                    Me.Write(B, 0, B.Length) '發送資料給設備
                    System.Threading.Thread.Sleep(Delay)
                    For ii As Integer = 0 To ST06D.ReturnDelay - 1
                        If CRC_Return(Ack_Byte, ReturnData) Then
                            Res = True
                            Exit For
                        End If
                        System.Threading.Thread.Sleep(1)
                    Next
                    If Res = True Then
                        Exit For
                    ElseIf i = ST06D.RepeatCount Then

                        Me.ALM = True
                        Return False
                    End If
                Next

                Me.ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Me.ALM = True
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
        End Try
    End Function
    ''' <summary>
    ''' Sets one coil at address Fun with function 5; Data supplies FF00 or 0 and is not changed
    ''' despite being ByRef. The device's reply is eight bytes long and is accepted on its CRC
    ''' alone.
    ''' </summary>
    Public Function WriteBit(Addr As Byte, Fun As CommandCode, ByRef Data As EnType, Optional Delay As Integer = 5) As Boolean
        Dim B(7) As Byte '傳送資料
        Dim Res As Boolean
        Try
            If ST06D.Simulation = True Then '模擬傳送

                Return True
            End If
            If Me.IsOpen Then '確定開啟成功
                While Interlocked.Exchange(Me.Busy, 1) <> 0
                    System.Threading.Thread.Sleep(1)
                End While
                ' Reply length equals the request length, eight bytes.
                ReDim Ack_Byte(7) '設置返回值大小
                B(0) = Addr + 1
                B(1) = &H5  'Function Code 5
                Dim word As New Bit16_Base
                word.U = Fun
                B(2) = word.By(1)
                B(3) = word.By(0)
                word.U = Data
                B(4) = word.By(1)
                B(5) = word.By(0)
                If CRC16(B) = False Then '計算CRC16
                    Return False '計算出錯
                End If

                For i As Integer = 0 To ST06D.RepeatCount

                    Array.Clear(Ack_Byte, 0, Ack_Byte.Length)
                    Me.DiscardInBuffer()
                    Me.DiscardOutBuffer()
                    Me.Write(B, 0, B.Length) '發送資料給設備
                    System.Threading.Thread.Sleep(Delay)
                    For ii As Integer = 0 To ST06D.ReturnDelay - 1
                        If CRC_Return(Ack_Byte) Then
                            Res = True
                            Exit For
                        End If
                        System.Threading.Thread.Sleep(1)
                    Next
                    If Res = True Then
                        Exit For
                    ElseIf i = ST06D.RepeatCount Then

                        Me.ALM = True
                        Return False
                    End If
                Next

                Me.ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Me.ALM = True
            Return False
        Finally
            Interlocked.Exchange(Me.Busy, 0)
        End Try
    End Function
    ''' <summary>
    ''' When Count is positive, allocates six entries in each per-channel array, with scale 1, unit
    ''' "g" and no decimal places; ZERO, Weight and Remarks keep their defaults. The port is opened
    ''' either way.
    ''' </summary>
    Public Function Init() As Boolean
        Try
            If ST06D.Count > 0 Then
                ReDim ZERO(5), Weight(5), Scale(5), unit(5), DecimalPlaces(5), Remarks(5)
                For i As Integer = 0 To Scale.Length - 1
                    Scale(i) = 1
                    unit(i) = "g"
                    DecimalPlaces(i) = 0
                Next

            End If
            If SerialPort_Open() = False Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Per-channel arrays allocated by Init with six entries each; they stay Nothing when Count is
    ''' not positive.
    ''' </summary>
    Public ZERO() As Integer
    Public Weight() As Integer
    Public Scale() As Double, unit() As String
    Public DecimalPlaces() As UInt16
    Public Remarks() As String
End Class
