' Drives one serial port shared by two device families: DTC units, reached with ASCII frames
' (colon, hex digit pairs, LRC, CR LF) at 7 data bits, even parity; and ST03D units, reached with
' 5- or 9-byte binary frames ending in an XOR check byte and '#', at 8 data bits, no parity. Each
' transaction method takes the shared Busy lock and sets the port parameters and Choose for its
' family. It then clears the reply buffer, writes the request and polls in 1 ms steps until the
' DataReceived handler has filled Ack_Str or Ack_Byte, or the retry limit runs out. Init must run
' after the shared device counts are set, because it sizes the per-device arrays and then opens
' the port. The shared ALM flag is raised on timeouts, exceptions, serial errors and failed opens,
' and cleared when a reply is accepted or the port opens.
Imports System.Threading

Public Class RS485
    Inherits SerialPort
    ''' <summary>
    ''' Transaction lock, 0 when free and 1 when held, taken with Interlocked.Exchange. It is
    ''' Shared, so calls on every instance queue behind one another.
    ''' </summary>
    Public Shared Busy As Integer = 0
    ''' <summary>
    ''' Shared alarm flag: the error handler, timeouts, caught exceptions and failed opens set it; a
    ''' finished reply wait or a successful open clears it.
    ''' </summary>
    Public Shared Property ALM As Boolean = False
    Public Shared Property DTC_Panel As Boolean = False
    Public Shared Property DTC_Panel_Addr As Short = 1
    Public Shared Property DTC_Count As Short = 0
    Public InputType As 传感器
    Public Interval As Integer = 100
    ''' <summary>
    ''' The per-DTC arrays from here on stay Nothing until Init sizes them to DTC_Count elements,
    ''' indexed 0 to DTC_Count - 1.
    ''' </summary>
    Public PV As Integer()
    Public SV As Integer()
    Public RUN As Boolean()
    Public Out1 As Boolean()
    Public Out2 As Boolean()
    Public ALM1 As Boolean()
    Public RX As Boolean()
    Public TX As Boolean()
    Public CT_ALM As Boolean()
    Public CT_Current As Integer()
    Public ALM_U As Integer()
    Public ALM_D As Integer()
    Public AT As Boolean()
    Public 补偿值 As Integer()
    Public OUT_Value As Integer()
    Public OUT_Max As Integer()
    Public OUT_Min As Integer()
    ''' <summary>
    ''' Collects DTC reply text from MyDataReceived; each ReadLine piece drops the LF but keeps the
    ''' CR that Check waits for.
    ''' </summary>
    Protected Friend Ack_Str As String
    ''' <summary>
    ''' Tells MyDataReceived whether to read a text line or a 9-byte block; each transaction sets it
    ''' before writing.
    ''' </summary>
    Private Choose As Choose_
    Public Shared Property DTC_BaudRate As Integer = 9600
    Public Shared Property ST03D_BaudRate As Integer = 9600
    ''' <summary>
    ''' Counts 1 ms polling rounds, not milliseconds of wall time, before a reply wait gives up.
    ''' </summary>
    Public Shared Property DTC_ReturnDelay As Integer = 100
    Public Shared Property ST03D_ReturnDelay As Integer = 100
    ''' <summary>
    ''' When True, opening and closing do nothing, reads return 0 and writes report success without
    ''' touching the port.
    ''' </summary>
    Public Shared Property Simulation As Boolean
    Public Shared Property ST03D_Count As Short = 0
    Public Shared Property ST03D_buffer As Integer = 5
    Public ST03D_ZERO As Integer()
    Public ST03D_Weight As Integer()
    Public ST03D_Scale As Double()
    ''' <summary>
    ''' Nine bytes, the length of an ST03D reply: marker, address, function, four data bytes, BCC
    ''' and '#'.
    ''' </summary>
    Public Ack_Byte(8) As Byte
    ''' <summary>
    ''' The handlers run on the serial port's event thread while the transaction methods poll
    ''' Ack_Str or Ack_Byte.
    ''' </summary>
    Sub New()
        AddHandler Me.DataReceived, New IO.Ports.SerialDataReceivedEventHandler(AddressOf MyDataReceived)
        AddHandler Me.ErrorReceived, New IO.Ports.SerialErrorReceivedEventHandler(AddressOf MyErrorReceived)
    End Sub
    Public Enum Choose_ As Byte
        DTC = 0
        ST03D = 1
    End Enum
    Public Function Init() As Boolean
        Try
            PortName = "COM" & GetINI("RS485", "COM", "", "c:\KinTai\config.ini")
            ' The port name is already set at this point, but the port is not opened when no
            ' device of either family is configured.
            If DTC_Count = 0 And ST03D_Count = 0 Then Return False
            If DTC_Count > 0 Then
                ReDim PV(DTC_Count - 1)
                ReDim SV(DTC_Count - 1)
                ReDim OUT_Value(DTC_Count - 1)
                ReDim OUT_Max(DTC_Count - 1)
                ReDim OUT_Min(DTC_Count - 1)
                ReDim RUN(DTC_Count - 1)
                ReDim Out1(DTC_Count - 1)
                ReDim Out2(DTC_Count - 1)
                ReDim RX(DTC_Count - 1)
                ReDim TX(DTC_Count - 1)
                ReDim AT(DTC_Count - 1)
                ReDim CT_ALM(DTC_Count - 1)
                ReDim CT_Current(DTC_Count - 1)
                ReDim ALM1(DTC_Count - 1)
                ReDim ALM_U(DTC_Count - 1)
                ReDim ALM_D(DTC_Count - 1)
                ReDim 补偿值(DTC_Count - 1)
            End If
            If ST03D_Count > 0 Then
                ReDim ST03D_ZERO(ST03D_Count - 1)
                ReDim ST03D_Weight(ST03D_Count - 1)
                ReDim ST03D_Scale(ST03D_Count - 1)
                ' Scales start at 1 so a device with no stored scale leaves its values unchanged
                ' when multiplied.
                For i As Integer = 0 To ST03D_Count - 1
                    ST03D_Scale(i) = 1
                Next
            End If
            If Not SerialPort_Open() Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function SerialPort_Open() As Boolean
        Try
            If Simulation Then Return True
            ' Closing first lets a repeat call reopen the port with the current settings instead
            ' of throwing on an already open port.
            If IsOpen Then Close()
            ' Forces the lock free whatever its state, so the next transaction can take it at
            ' once.
            Interlocked.Exchange(Busy, 0)
            Open()
            ALM = False
            Return True
        Catch ex As Exception
            ALM = True
            Return False
        End Try
    End Function
    Public Sub SerialPort_Close()
        Try
            If Simulation Then Return
            If IsOpen Then Close()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Builds a DTC request: ':' plus the hex pairs plus an LRC pair plus CR LF. For 01 03 10 00 00
    ''' 02 the byte sum is &amp;H16, and its negated low byte is &amp;HEA, giving ":010310000002EA"
    ''' followed by CR LF.
    ''' </summary>
    Private Shared Function CRC(Command() As String) As String
        Dim crc_ As Short, out As String, Hex_L As String
        out = ":"
        For i = 0 To Command.Length - 1
            crc_ += CByte("&H" & Command(i))
        Next
        ' Negating the sum and keeping the low byte (next steps) makes all bytes plus the LRC add
        ' up to 0 modulo 256.
        crc_ = -crc_
        For i = 0 To Command.Length - 1
            out += Command(i)
        Next
        crc_ = crc_ And (&HFF)
        Hex_L = Hex(crc_)
        Do While Hex_L.Length < 2
            Hex_L = "0" & Hex_L
        Loop
        out += Hex_L & vbCrLf
        Return out
    End Function
    ''' <summary>
    ''' A DTC reply may arrive over several events, so text is appended rather than replaced.
    ''' </summary>
    Private Sub MyDataReceived()
        Try
            Select Case Choose
                Case Choose_.DTC
                    ' ReadLine waits for the NewLine sequence, LF by default, and returns the text
                    ' before it.
                    Ack_Str += ReadLine()
                Case Choose_.ST03D
                    ' Bytes are taken only when exactly nine are waiting; with fewer, nothing is
                    ' read and a later event retries.
                    If BytesToRead = Ack_Byte.Length Then Read(Ack_Byte, 0, BytesToRead)
            End Select
        Catch ex As Exception

        End Try
    End Sub
    Private Sub MyErrorReceived()
        ALM = True
    End Sub
    ''' <summary>
    ''' Checks a received DTC line, which ends with CR because the LF was consumed by ReadLine. An
    ''' empty string, a missing ':' or CR, or a bad LRC all give False.
    ''' </summary>
    Private Shared Function CRC(Str As String) As Boolean
        Dim crc_ As Short, Strs() As String, Hex_L As String
        Try
            ' Gives one slot per hex pair between ':' and CR. An 18-character two-register reply
            ' gives (18 - 4) \ 2 = 7, so indices 0 to 7.
            ReDim Strs((Str.Length - 4) \ 2)
            If Str.Length = 0 Then Return False
            If Str(0) <> ":" Then Return False
            If Str(Str.Length - 1) <> vbCr Then Return False
            For i = 0 To Strs.Length - 1
                ' Mid is 1-based, so pair i starts at position 2i + 2, just after the colon; the
                ' last pair is the received LRC.
                Strs(i) = Mid(Str, (i + 1) * 2, 2)
            Next
            ' Every pair except the final LRC pair is summed, then the LRC is recomputed as in the
            ' request builder.
            For i = 0 To Strs.Length - 2
                crc_ += CByte("&H" & Strs(i))
            Next
            crc_ = -crc_
            crc_ = crc_ And (&HFF)
            Hex_L = Hex(crc_)
            Do While Hex_L.Length < 2
                Hex_L = "0" & Hex_L
            Loop
            If Hex_L = Strs(Strs.Length - 1) Then Return True
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True while the reply is still incomplete, meaning empty or not yet ending in CR, so
    ''' callers loop on it.
    ''' </summary>
    Private Shared Function Check(Str As String) As Boolean
        If Str.Length < 1 Then Return True
        If Str(Str.Length - 1) = vbCr Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Validates a DTC read reply and converts its data digits into Data. Type picks one 16-bit
    ''' word or two words combined into 32 bits.
    ''' </summary>
    Private Shared Function CRC_IN(Str As String, ByRef Data As Integer, Type As Boolean) As Boolean
        Dim Str_Data As String, Str2 As String, Str3 As String
        If Not CRC(Str) Then Return False
        Str_Data = Str
        ' Seven characters are the colon and the address, function and byte-count pairs.
        Str_Data = Str_Data.Remove(0, 7)
        If Type Then
            ' For a two-register reply the rest is 8 data digits, 2 LRC digits and CR; for the
            ' 9-coil reply 4 data digits, the LRC and CR. Dropping all after the first 4 digits
            ' leaves the first register, or the two coil bytes.
            Str_Data = Str_Data.Remove(4, Str_Data.Length - 4)
            Str2 = Mid(Str_Data, 1, 2)
            Str3 = Mid(Str_Data, 3, 2)
            Str_Data = Str2 + Str3
        Else
            ' Removing the LRC pair and CR leaves exactly the eight data digits.
            Str_Data = Str_Data.Remove(8, 3)
            Str2 = Mid(Str_Data, 1, 2)
            Str3 = Mid(Str_Data, 3, 2)
            Dim Str4, Str5 As String
            Str4 = Mid(Str_Data, 5, 2)
            Str5 = Mid(Str_Data, 7, 2)
            ' The second register's digits move to the front, so it becomes the high word and the
            ' first register the low word.
            Str_Data = Str4 + Str5 + Str2 + Str3
        End If
        ' Eight digits are a signed 32-bit value, so "FFFF0131" is -65231.
        Data = Convert.ToInt32(Str_Data, 16)
        Return True
    End Function
    ''' <summary>
    ''' A DTC write succeeds only if the device echoes the request exactly.
    ''' </summary>
    Private Shared Function CRC_OUT(command As String, Str As String) As Boolean
        ' The sent frame ends in CR LF while the reply has lost its LF, so the LF is added back
        ' for the comparison.
        If command <> Str & vbLf Then Return False
        If Not CRC(Str) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Reads two holding registers (function 03, count 2) starting at Command. Data is set only
    ''' when the reply passes its LRC check.
    ''' </summary>
    Public Function Read_Data(Addr As Byte, Command As UShort, ByRef Data As Integer, Type As Boolean) As Boolean
        Dim Locked As Boolean
        Try
            If Simulation Then
                Data = 0
                Return True
            End If
            If IsOpen Then
                ' Exchange returns the previous value, so this spins until Busy was 0 and leaves
                ' it at 1. Busy is shared, so only one transaction runs at a time across all
                ' instances. The Finally block sets it back to 0 only when this call took it.
                Do While Interlocked.Exchange(Busy, 1) : Threading.Thread.Sleep(1) : Loop : Locked = True
                ' Port parameters are set on every call because ST03D transactions change them.
                BaudRate = DTC_BaudRate
                DataBits = 7
                Parity = IO.Ports.Parity.Even
                StopBits = IO.Ports.StopBits.One
                Choose = Choose_.DTC
                Dim cmd(5) As String, str As String, reTryCount As Integer
                cmd(0) = Hex(Addr)
                If cmd(0).Length < 2 Then cmd(0) = "0" & cmd(0)
                cmd(1) = "03"
                ' The register address is split into high and low bytes, so &H1001 becomes "10"
                ' and "01".
                cmd(2) = Hex(Command \ 256)
                If cmd(2).Length < 2 Then cmd(2) = "0" & cmd(2)
                cmd(3) = Hex(Command Mod 256)
                If cmd(3).Length < 2 Then cmd(3) = "0" & cmd(3)
                cmd(4) = "00"
                cmd(5) = "02"
                str = CRC(cmd)
                Ack_Str = ""
                ' Clearing both buffers drops bytes left by an earlier exchange before the new
                ' request goes out.
                DiscardInBuffer()
                DiscardOutBuffer()
                Write(str)
                Threading.Thread.Sleep(5)
                ' Each round sleeps 1 ms, and the wait ends after DTC_ReturnDelay rounds. A Return
                ' inside Try still runs Finally, so the lock is released.
                Do While Check(Ack_Str)
                    Threading.Thread.Sleep(1)
                    reTryCount += 1
                    If reTryCount = DTC_ReturnDelay Then
                        ALM = True
                        Return False
                    End If
                Loop
                ALM = False
                If CRC_IN(Ack_Str, Data, Type) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            If Locked Then Interlocked.Exchange(Busy, 0)
        End Try
    End Function
    ''' <summary>
    ''' Reads nine coils (function 01) starting at Command. The two status bytes come back as one
    ''' value, with the first byte as the high byte.
    ''' </summary>
    Public Function Read_Data(Addr As Byte, Command As UShort, ByRef Data As Integer) As Boolean
        Dim Locked As Boolean
        Try
            If Simulation Then
                Data = 0
                Return True
            End If
            If IsOpen Then
                Do While Interlocked.Exchange(Busy, 1) : Threading.Thread.Sleep(1) : Loop : Locked = True
                BaudRate = DTC_BaudRate
                DataBits = 7
                Parity = IO.Ports.Parity.Even
                StopBits = IO.Ports.StopBits.One
                Choose = Choose_.DTC
                Dim cmd(5) As String, str As String, reTryCount As Integer
                cmd(0) = Hex(Addr)
                If cmd(0).Length < 2 Then cmd(0) = "0" & cmd(0)
                cmd(1) = "01"
                cmd(2) = Hex(Command \ 256)
                If cmd(2).Length < 2 Then cmd(2) = "0" & cmd(2)
                cmd(3) = Hex(Command Mod 256)
                If cmd(3).Length < 2 Then cmd(3) = "0" & cmd(3)
                cmd(4) = "00"
                cmd(5) = "09"
                str = CRC(cmd)
                Ack_Str = ""
                DiscardInBuffer()
                DiscardOutBuffer()
                Write(str)
                Threading.Thread.Sleep(5)
                Do While Check(Ack_Str)
                    Threading.Thread.Sleep(1)
                    reTryCount += 1
                    If reTryCount = DTC_ReturnDelay Then
                        ALM = True
                        Return False
                    End If
                Loop
                ALM = False
                If CRC_IN(Ack_Str, Data, True) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            If Locked Then Interlocked.Exchange(Busy, 0)
        End Try
    End Function
    ''' <summary>
    ''' Writes one register (function 06); success means the device echoed the frame unchanged.
    ''' </summary>
    Public Function Write_Data(Addr As Byte, Command As UShort, Data As Short) As Boolean
        Dim Locked As Boolean
        Try
            If Simulation Then Return True
            If IsOpen Then
                Do While Interlocked.Exchange(Busy, 1) : Threading.Thread.Sleep(1) : Loop : Locked = True
                BaudRate = DTC_BaudRate
                DataBits = 7
                Parity = IO.Ports.Parity.Even
                StopBits = IO.Ports.StopBits.One
                Choose = Choose_.DTC
                Dim cmd(5) As String, str As String, reTryCount As Integer
                cmd(0) = Hex(Addr)
                If cmd(0).Length < 2 Then cmd(0) = "0" & cmd(0)
                cmd(1) = "06"
                str = Hex(Command)
                Do While str.Length < 4
                    str = "0" & str
                Loop
                cmd(2) = Mid(str, 1, 2)
                cmd(3) = Mid(str, 3, 2)
                ' Hex of a negative Short gives its 16-bit two's complement, so -5 is sent as
                ' "FFFB".
                str = Hex(Data)
                Do While str.Length < 4
                    str = "0" & str
                Loop
                cmd(4) = Mid(str, 1, 2)
                cmd(5) = Mid(str, 3, 2)
                str = CRC(cmd)
                Ack_Str = ""
                DiscardInBuffer()
                DiscardOutBuffer()
                Write(str)
                Threading.Thread.Sleep(5)
                Do While Check(Ack_Str)
                    Threading.Thread.Sleep(1)
                    reTryCount += 1
                    If reTryCount = DTC_ReturnDelay Then
                        ALM = True
                        Return False
                    End If
                Loop
                ALM = False
                If CRC_OUT(str, Ack_Str) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            If Locked Then Interlocked.Exchange(Busy, 0)
        End Try
    End Function
    ''' <summary>
    ''' Sets one coil (function 05) to FF00 for on or 0000 for off; success also depends on an exact
    ''' echo.
    ''' </summary>
    Public Function Write_Data_Bit(Addr As Byte, Command As UShort, OnOff As Bit_OnOff) As Boolean
        Dim Locked As Boolean
        Try
            If Simulation Then Return True
            If IsOpen Then
                Do While Interlocked.Exchange(Busy, 1) : Threading.Thread.Sleep(1) : Loop : Locked = True
                BaudRate = DTC_BaudRate
                DataBits = 7
                Parity = IO.Ports.Parity.Even
                StopBits = IO.Ports.StopBits.One
                Choose = Choose_.DTC
                Dim cmd(5) As String, str As String, reTryCount As Integer
                cmd(0) = Hex(Addr)
                If cmd(0).Length < 2 Then cmd(0) = "0" & cmd(0)
                cmd(1) = "05"
                str = Hex(Command)
                Do While str.Length < 4
                    str = "0" & str
                Loop
                cmd(2) = Mid(str, 1, 2)
                cmd(3) = Mid(str, 3, 2)
                ' To_Off gives "0" from Hex and is padded to "0000"; To_On gives "FF00" as is.
                str = Hex(OnOff)
                Do While str.Length < 4
                    str = "0" & str
                Loop
                cmd(4) = Mid(str, 1, 2)
                cmd(5) = Mid(str, 3, 2)
                str = CRC(cmd)
                Ack_Str = ""
                DiscardInBuffer()
                DiscardOutBuffer()
                Write(str)
                Threading.Thread.Sleep(5)
                Do While Check(Ack_Str)
                    Threading.Thread.Sleep(1)
                    reTryCount += 1
                    If reTryCount = DTC_ReturnDelay Then
                        ALM = True
                        Return False
                    End If
                Loop
                ALM = False
                If CRC_OUT(str, Ack_Str) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            If Locked Then Interlocked.Exchange(Busy, 0)
        End Try
    End Function
    ''' <summary>
    ''' These are the two values the coil-write frame sends as its data field.
    ''' </summary>
    Enum Bit_OnOff As UInt16
        To_On = &HFF00
        To_Off = &H0
    End Enum
    ''' <summary>
    ''' Register addresses for the DTC calls, sent as four hex digits in the address field.
    ''' </summary>
    Enum Command_Addr As UInt16
        PV = &H1000
        SV = &H1001
        InPut_Max = &H1002
        InPut_Min = &H1003
        传感器 = &H1004
        控制方式 = &H1005
        输出1控制选择 = &H1006
        第一组控制周期 = &H1007
        第二组控制周期 = &H1008
        PB比例带设定值 = &H1009
        Ti积分设定值 = &H100A
        Td微分设定值 = &H100B
        积分量默认值 = &H100C
        比例控制误差补偿 = &H100D
        双输出时COEF设定 = &H100E
        双输出时Dead_Band设定 = &H100F
        输出1迟滞设定值 = &H1010
        输出2迟滞设定值 = &H1011
        输出1读写 = &H1012
        输出2读写 = &H1013
        模拟输出上限调整 = &H1014
        模拟输出下限调整 = &H1015
        误差补偿 = &H1016
        警报1输出模式 = &H1020
        警报2输出模式 = &H1021
        自动设定通信 = &H1022
        输出2控制选择 = &H1023
        输出1上限报警值 = &H1024
        输出1下限报警值 = &H1025
        输出2上限报警值 = &H1026
        输出2下限报警值 = &H1027
        读写状态 = &H102A
        读取CT电流 = &H102B
        设定正负比例输出 = &H102C
        LED状态 = &H102E
        软件版本 = &H102F

        比例输出上限 = &H1037
        比例输出下限 = &H1038
        读取CT警报状态 = &H1039
        控制执行停止设定 = &H1068
        读写通信地址 = &H1071
        读写通信格式 = &H1072
        读写通信速度 = &H1073
        读写通信位长度 = &H1074
        读写通信校验位 = &H1075
        读写通信停止位 = &H1076


        温度单位选择 = &H811
        读写自动调谐状态 = &H813
        控制执行停止 = &H814
    End Enum
    ''' <summary>
    ''' Function codes sent as the third byte of ST03D frames.
    ''' </summary>
    Enum Command_FUN As Byte
        AD码 = 0
        测量值 = 1
        设备地址 = 2
        零点值 = 3
        校准点数 = 4
        第1点AD码 = 5
        第2点AD码 = 6
        第3点AD码 = 7
        第4点AD码 = 8
        第5点AD码 = 9
        第6点AD码 = 10
        第7点AD码 = 11
        第8点AD码 = 12
        第9点AD码 = 13
        第1点设定值 = 14
        第2点设定值 = 15
        第3点设定值 = 16
        第4点设定值 = 17
        第5点设定值 = 18
        第6点设定值 = 19
        第7点设定值 = 20
        第8点设定值 = 21
        第9点设定值 = 22
    End Enum

    ''' <summary>
    ''' Reads one 32-bit value from an ST03D device with a 5-byte query. It returns False without
    ''' using the port while PLC.PLCRun is False.
    ''' </summary>
    Public Function GetData(Addr As Byte, Fun As Command_FUN, ByRef ReturnData As Integer) As Boolean
        Dim Locked As Boolean
        Try
            If PLC.PLCRun = False Then Return False
            If Simulation Then
                ReturnData = 0
                Return True
            End If
            If IsOpen Then
                Do While Interlocked.Exchange(Busy, 1) : Threading.Thread.Sleep(1) : Loop : Locked = True
                BaudRate = ST03D_BaudRate
                DataBits = 8
                Parity = IO.Ports.Parity.None
                StopBits = IO.Ports.StopBits.One
                Choose = Choose_.ST03D
                Dim Data_Byte(4) As Byte, reTryCount As Integer
                Data_Byte(0) = &H3F
                Data_Byte(1) = Addr
                Data_Byte(2) = Fun
                ' The two trailing bytes are filled here; for Addr 1 and Fun 0 the frame is 3F 01
                ' 00 3E 23, since 3F Xor 01 Xor 00 = 3E.
                If CRC(Data_Byte) = False Then Return False
                ' A zeroed buffer fails the check because its last byte is not &H23, so the wait
                ' loop cannot stop on an old reply.
                Array.Clear(Ack_Byte, 0, Ack_Byte.Length)
                DiscardInBuffer()
                DiscardOutBuffer()
                Write(Data_Byte, 0, Data_Byte.Length)
                Threading.Thread.Sleep(5)
                ' CRC_Return returns True while the reply is still invalid and False once it
                ' parses, so the loop keeps waiting on True.
                Do While CRC_Return(Ack_Byte, ReturnData)
                    Threading.Thread.Sleep(1)
                    reTryCount += 1
                    If reTryCount = ST03D_ReturnDelay Then
                        ALM = True
                        Return False
                    End If
                Loop
                ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            If Locked Then Interlocked.Exchange(Busy, 0)
        End Try
    End Function
    ''' <summary>
    ''' Writes a 32-bit value to an ST03D device as a 9-byte frame. The reply is checked only for
    ''' its BCC and '#', not compared with the request.
    ''' </summary>
    Public Function SetData(Addr As Byte, Fun As Command_FUN, ByRef Data As Integer) As Boolean
        Dim Locked As Boolean
        Try
            If PLC.PLCRun = False Then Return False
            If Simulation Then
                Data = 0
                Return True
            End If
            If IsOpen Then
                Do While Interlocked.Exchange(Busy, 1) : Threading.Thread.Sleep(1) : Loop : Locked = True
                BaudRate = ST03D_BaudRate
                DataBits = 8
                Parity = IO.Ports.Parity.None
                StopBits = IO.Ports.StopBits.One
                Choose = Choose_.ST03D
                Dim Data_Byte(8) As Byte, reTryCount As Integer, Data_Str As String
                ' Hex(300) is "12C", and the loop prepends 8 - 3 = 5 zeros to give "0000012C",
                ' sent as bytes 00 00 01 2C. Negative values already give eight digits.
                Data_Str = Hex(Data)
                If Data_Str.Length < 8 Then
                    For i = Data_Str.Length To 7
                        Data_Str = "0" + Data_Str
                    Next
                End If
                Data_Byte(0) = &H3D
                Data_Byte(1) = Addr
                Data_Byte(2) = Fun
                ' Each pair is parsed as a number and then narrowed into a byte.
                Data_Byte(3) = CDbl("&H" + Mid(Data_Str, 1, 2))
                Data_Byte(4) = CDbl("&H" + Mid(Data_Str, 3, 2))
                Data_Byte(5) = CDbl("&H" + Mid(Data_Str, 5, 2))
                Data_Byte(6) = CDbl("&H" + Mid(Data_Str, 7, 2))
                If CRC(Data_Byte) = False Then Return False
                Array.Clear(Ack_Byte, 0, Ack_Byte.Length)
                DiscardInBuffer()
                DiscardOutBuffer()
                Write(Data_Byte, 0, Data_Byte.Length)
                ' The wait before polling is longer than the 5 ms used for reads.
                Threading.Thread.Sleep(20)
                Do While CRC_Return(Ack_Byte)
                    Threading.Thread.Sleep(1)
                    reTryCount += 1
                    If reTryCount = ST03D_ReturnDelay Then
                        ALM = True
                        Return False
                    End If
                Loop
                ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            If Locked Then Interlocked.Exchange(Busy, 0)
        End Try
    End Function
    ''' <summary>
    ''' Fills the last two bytes of an ST03D frame in place: the XOR of all earlier bytes, then '#'
    ''' (&amp;H23). Returns False while PLC.PLCRun is False.
    ''' </summary>
    Public Shared Function CRC(ByRef command() As Byte) As Boolean
        Dim BCC As Byte
        If PLC.PLCRun = False Then Return False
        Try
            For i = 0 To command.Length - 3
                BCC = BCC Xor command(i)
            Next
            command(command.Length - 2) = BCC
            command(command.Length - 1) = &H23
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Checks a 9-byte ST03D reply: the XOR of bytes 0 to 6 must equal byte 7, and byte 8 must be
    ''' '#'. On a match it sets Data and returns False; otherwise it returns True, the "keep
    ''' waiting" signal for GetData.
    ''' </summary>
    Public Shared Function CRC_Return(Ack_Byte() As Byte, ByRef Data As Integer) As Boolean
        Dim BCC As Byte, Str() As String = New String(3) {}, Bit32 As Bit32_Base
        If PLC.PLCRun = False Then Return False
        Try
            ' The fixed bound of 6 assumes the 9-byte layout, with the check byte at index 7.
            For i = 0 To 6
                BCC = BCC Xor Ack_Byte(i)
            Next
            If Ack_Byte(Ack_Byte.Length - 2) = BCC And Ack_Byte(Ack_Byte.Length - 1) = &H23 Then
                For i = 0 To 3
                    Str(i) = Hex(Ack_Byte(i + 3))
                    If Str(i).Length < 2 Then Str(i) = "0" + Str(i)
                Next
                ' Data bytes 3 to 6 arrive most significant first and are stored into Bit32 at
                ' indices 3 down to 0 before Data is read from it.
                Bit32.By(3) = Val("&H" + Str(0))
                Bit32.By(2) = Val("&H" + Str(1))
                Bit32.By(1) = Val("&H" + Str(2))
                Bit32.By(0) = Val("&H" + Str(3))
                Data = Bit32.L
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Same framing check without extracting data, used by SetData. False means a valid reply has
    ''' arrived.
    ''' </summary>
    Public Shared Function CRC_Return(Ack_Byte() As Byte) As Boolean
        Dim BCC As Byte
        If PLC.PLCRun = False Then Return False
        Try
            For i = 0 To 6
                BCC = BCC Xor Ack_Byte(i)
            Next
            If Ack_Byte(Ack_Byte.Length - 2) = BCC And Ack_Byte(Ack_Byte.Length - 1) = &H23 Then Return False
            Return True
        Catch ex As Exception
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Shares its name with the Command_Addr.传感器 register; the InputType field holds one of these
    ''' codes.
    ''' </summary>
    Enum 传感器 As UInt16
        K = &H0
        J = &H1
        T = &H2
        E = &H3
        N = &H4
        R = &H5
        S = &H6
        B = &H7
        L = &H8
        U = &H9
        TXK = &HA
        JPt100 = &HB
        Pt100 = &HC
        _0_5V = &HD
        _0_10V = &HE
        _0_20ma = &HF
        _4_20ma = &H10
        _0_50ma = &H11
    End Enum
End Class
