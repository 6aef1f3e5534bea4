' Drives a valve controller with a heater over a serial line using short ASCII commands that end
' in CR LF, and keeps the last values read or set in public fields. The DataReceived handler
' appends received bytes to Ack_Str on the port's event thread, while each command method polls
' CRC_Return from the caller's thread until Ack_Str holds a complete, accepted reply. Commands are
' serialized by spinning on Busy with Interlocked.Exchange, and the shared Delay, ReturnDelay and
' RepeatCount settings fix the timing for all instances. SerialPort_Open must succeed first, since
' every command method returns False at once when the port is closed; Init then reads valve status
' and heater status in that order.
Imports System.IO.Ports
Imports System.Threading
''' <summary>
''' SerialPort subclass for the valve controller. Every command method follows one pattern: take the
''' Busy lock; clear Ack_Str, send and poll for a reply at each attempt; set ALM from the outcome,
''' and release the lock in Finally.
''' </summary>
Public Class EFD_PulseValve
    Inherits SerialPort

    ''' <summary>
    ''' The numeric value is what SetMode sends, so Timed goes out as "1drv1". ReadyValveStatus and
    ''' SetMode set Mode from the reply text, not from these numbers.
    ''' </summary>
    Public Enum ModeType As UShort
        Timed = 1
        Purege = 2
        Continuous = 3
    End Enum

    ''' <summary>
    ''' SetHeaterMode sends the numeric value before "chtr", so 使能 goes out as "1chtr".
    ''' ReadyHeaterStatus and SetHeaterMode only ever assign 使能 or 无效.
    ''' </summary>
    Public Enum HeaterStatusType As UShort
        无效 = 0
        使能 = 1
        读取 = 2
    End Enum
    ''' <summary>
    ''' Lock word for the command methods, where 0 means free and 1 means held. A command spins
    ''' until Interlocked.Exchange swaps in 1 over a 0, and writes 0 back in its Finally.
    ''' SerialPort_Open also forces it to 0.
    ''' </summary>
    Public Busy As Integer
    ''' <summary>
    ''' Alarm flag. It is set True when a command runs out of attempts, when the port raises an
    ''' error or when opening fails, and set False by a successful command or open. Each outcome
    ''' overwrites the one before.
    ''' </summary>
    Public ALM As Boolean
    ''' <summary>
    ''' Milliseconds from taking the lock to the end of the last command, all attempts included. It
    ''' stays 0 when the port was closed, because the stopwatch was reset at the end of the previous
    ''' call and never started.
    ''' </summary>
    Public RunTime As Long
    ''' <summary>
    ''' Milliseconds slept after each Write before polling starts. It is Shared, so it applies to
    ''' every instance.
    ''' </summary>
    Public Shared Property Delay As Integer = 2
    ''' <summary>
    ''' This is a count of 1 ms polls per attempt, not a time. Thread.Sleep(1) can last longer, so
    ''' with the defaults an attempt that gets no reply waits at least about 502 ms (2 + 500).
    ''' </summary>
    Public Shared Property ReturnDelay As Integer = 500

    ''' <summary>
    ''' These are extra attempts. Each command loops i from 0 to RepeatCount, so the default of 1
    ''' gives two sends and 0 gives one.
    ''' </summary>
    Public Shared Property RepeatCount As UShort = 1
    ''' <summary>
    ''' Reply text gathered by MyDataReceived, one character per received byte. Each attempt resets
    ''' it to an empty string before sending.
    ''' </summary>
    Private Ack_Str As String
    ''' <summary>
    ''' Reset at the start and end of each command so that RunTime covers only that call.
    ''' </summary>
    Private ReadOnly St As New Stopwatch

    ''' <summary>
    ''' The fields from here on cache controller state. This class assigns them only while handling
    ''' a complete reply to a status read or to a Set command.
    ''' </summary>
    Public Mode As ModeType
    Public HeaterStatus As HeaterStatusType
    Public TemperatureSV As Double
    Public Temperature As Double
    Public StackTemperature As Double
    Public DispenseCount As UShort
    Public ON_Time As Double
    ''' <summary>
    ''' Cycle is read from the reply, and ReadyValveStatus derives OFF_Time and Frequency from it.
    ''' SetOFF_Time writes OFF_Time directly and leaves Cycle and Frequency as they were.
    ''' </summary>
    Public OFF_Time As Double
    Public Cycle As Double
    Public Frequency As Double
    Public PowerON As Boolean

    ''' <summary>
    ''' ReadyValveStatus fills OpenRamp and CloseRamp from the reply text as printed. SetOpenRamp
    ''' and SetCloseRamp store the sent whole number divided by 1000, so 250 becomes 0.25.
    ''' </summary>
    Public OpenRamp As Double
    Public CloseRamp As Double
    ''' <summary>
    ''' OpenNum is read from the "Profile Fall" line and CloseNum from the "Profile Rise" line.
    ''' </summary>
    Public OpenNum As UShort
    Public CloseNum As UShort
    Public Stroke As UShort
    Public CloseVoltage As UShort
    Public ShotsCount As UInteger
    Public ValveON As Boolean
    ''' <summary>
    ''' ReadyAlarm returns its text through a parameter also named Alarm, which hides this field
    ''' inside that method, so ReadyAlarm writes only the caller's variable.
    ''' </summary>
    Public Alarm As String
    ''' <summary>
    ''' Sets 115200 baud, 8 data bits, no parity and one stop bit, and hooks the receive and error
    ''' handlers. PortName keeps the SerialPort default, and the port stays closed until
    ''' SerialPort_Open.
    ''' </summary>
    Public Sub New()
        BaudRate = 115200 : DataBits = 8 : Parity = Parity.None : StopBits = StopBits.One
        AddHandler Me.DataReceived, AddressOf Me.MyDataReceived
        AddHandler Me.ErrorReceived, AddressOf Me.MyErrorReceived
    End Sub

    ''' <summary>
    ''' Uses the same settings, with PortName built from the number, so 3 gives "COM3". The port is
    ''' still left closed.
    ''' </summary>
    Public Sub New(COM As Integer)
        PortName = "COM" & COM : BaudRate = 115200 : DataBits = 8 : Parity = Parity.None : StopBits = StopBits.One
        AddHandler Me.DataReceived, AddressOf Me.MyDataReceived
        AddHandler Me.ErrorReceived, AddressOf Me.MyErrorReceived

    End Sub

    ''' <summary>
    ''' Runs on the SerialPort event thread while a command method polls Ack_Str from its own
    ''' thread. It reads only the bytes waiting at that moment and appends them. Later bytes raise
    ''' further events, so a multi-line reply can arrive in several pieces.
    ''' </summary>
    Private Sub MyDataReceived()
        Dim ReceiveBuff() As Byte, i As Integer
        Dim ReadCount As Integer
        Try
            If Me.BytesToRead > 0 Then
                ReDim ReceiveBuff(Me.BytesToRead - 1)
                ' Read may return fewer bytes than were asked for, so only ReadCount characters
                ' are appended.
                ReadCount = Me.Read(ReceiveBuff, 0, ReceiveBuff.Length)
                For i = 0 To ReadCount - 1
                    ' Chr turns each byte into one character, so a reply of n bytes adds n
                    ' characters to Ack_Str.
                    Me.Ack_Str &= Chr(ReceiveBuff(i))
                Next
            End If
        Catch ex As Exception
            ' A read failure empties Ack_Str and drops any part of a reply gathered so far. The
            ' polling command then needs later data to form a complete reply, or it runs out of
            ' polls.
            Ack_Str = ""
        End Try

    End Sub
    ''' <summary>
    ''' Any port error only sets ALM, and the next command's outcome overwrites it.
    ''' </summary>
    Private Sub MyErrorReceived()
        ALM = True
    End Sub
    ''' <summary>
    ''' If the port is already open it is closed first, so calling this again reopens it. On success
    ''' it also clears ALM and forces Busy to 0, which releases the lock even if a command still
    ''' holds it.
    ''' </summary>
    Public Function SerialPort_Open() As Boolean
        Try
            If Me.IsOpen Then Me.Close()
            Me.Open()
            Interlocked.Exchange(Busy, 0)
            ALM = False
            Return True
        Catch ex As Exception
            ' Failures such as a missing or busy port come back as False with ALM set, not as an
            ' exception.
            ALM = True
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Errors while closing are swallowed, so the caller gets no sign of a failed close.
    ''' </summary>
    Public Sub SerialPort_Close()
        Try
            If Me.IsOpen Then Me.Close()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Accepts Ack_Str as a reply only when it contains "&lt;3", contains no "&lt;?" and ends with
    ''' a blank line, and only then writes Data and returns True. It compares text markers only, and
    ''' any exception gives False.
    ''' </summary>
    Private Function CRC_Return(ByRef Data As String) As Boolean

        Try
            ' Once "<?" has arrived, every later poll in the same attempt also fails, because
            ' Ack_Str is cleared only when the next attempt starts. That attempt therefore uses
            ' all of its ReturnDelay polls.
            If Me.Ack_Str.Contains("<?") Then Return False
            ' This uses Contains, not StartsWith, so the marker may sit anywhere in the gathered
            ' text.
            If Me.Ack_Str.Contains("<3") = False Then Return False
            ' A reply ends with an empty line, CR LF CR LF; a multi-line reply that is still
            ' arriving is not taken.
            If Me.Ack_Str.EndsWith(vbCrLf & vbCrLf) = False Then Return False
            ' This drops the first 2 and the last 4 characters. For a 10-character reply, Data is
            ' characters 2 to 5.
            If Me.Ack_Str.Length >= 6 Then Data = Me.Ack_Str.Substring(2, Me.Ack_Str.Length - 6) Else Data = ""
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Reads valve status and then heater status, and stops at the first failure, so the heater
    ''' fields are not refreshed when the valve read fails. Each read takes and releases the lock on
    ''' its own.
    ''' </summary>
    Public Function Init() As Boolean
        If ReadyValveStatus() = False Then Return False
        If ReadyHeaterStatus() = False Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Sends "rdr1" and parses the multi-line status reply line by line into the cached fields.
    ''' Success needs a line containing "Numb Shots". A complete reply without that line is still
    ''' parsed into the fields, but it counts as a failed attempt and the command is sent again.
    ''' </summary>
    Public Function ReadyValveStatus() As Boolean
        Dim Ready As Boolean
        Dim srs() As String
        Dim Data As String = ""
        Dim Command As String
        Try
            If Me.IsOpen Then
                ' Spins until this call swaps 1 into Busy over a 0. While another caller holds the
                ' lock, this thread sleeps in 1 ms steps with no timeout.
                Do Until Interlocked.Exchange(Busy, 1) = 0
                    Thread.Sleep(1)
                Loop
                ' The stopwatch starts only after the lock is taken, so time spent waiting for
                ' another caller is not counted in RunTime.
                St.Reset()
                St.Start()
                Command = "rdr1" + vbCrLf
                ' Each pass is one attempt: clear the driver buffers and Ack_Str, so a retry reads
                ' only the reply to its own send, send, wait Delay, then poll up to ReturnDelay
                ' times.
                For i As Integer = 0 To RepeatCount
                    Me.DiscardInBuffer() : Ack_Str = ""
                    Me.DiscardOutBuffer()
                    Me.Write(Command)
                    Thread.Sleep(Delay)
                    For j As Integer = 0 To ReturnDelay - 1
                        If CRC_Return(Data) Then
                            ' Data keeps the CR LF pairs between lines, because only the outer
                            ' characters were cut, so splitting gives one entry per reply line.
                            srs = Split(Data, vbCrLf)
                            For k As Integer = 0 To srs.Length - 1
                                ' Select Case True takes the first Case whose test holds, so the
                                ' order of the tests decides which field a line feeds. Contains is
                                ' case-sensitive, so "Up Ramp Time" does not match "TIME".
                                Select Case True
                                    Case srs(k).Contains("Power") And srs(k).Contains("ON")
                                        PowerON = True
                                    Case srs(k).Contains("Power") And srs(k).Contains("OFF")
                                        PowerON = False
                                    Case srs(k).Contains("TIME")
                                        Mode = ModeType.Timed
                                    Case srs(k).Contains("PURG")
                                        Mode = ModeType.Purege
                                    Case srs(k).Contains("CONT")
                                        Mode = ModeType.Continuous
                                    Case srs(k).Contains("Profile Rise")
                                        ' Columns are fixed, and the digit is the 16th character.
                                        ' A line too short for Substring, or text that CInt cannot
                                        ' parse, throws, and the outer Catch returns False.
                                        CloseNum = CInt(srs(k).Substring(15, 1))
                                    Case srs(k).Contains("Profile Fall")
                                        OpenNum = CInt(srs(k).Substring(15, 1))
                                    Case srs(k).Contains("PULSE")
                                        ' The seven characters are converted to Double by implicit
                                        ' conversion, which uses the current culture's number
                                        ' format.
                                        ON_Time = srs(k).Substring(7, 7)

                                    Case srs(k).Contains("CYCLE")
                                        Cycle = srs(k).Substring(7, 7)
                                        ' OFF_Time uses the ON_Time from the PULSE line, so it is
                                        ' current only when that line comes before CYCLE in the
                                        ' reply. Otherwise it uses the previous ON_Time.
                                        OFF_Time = Cycle - ON_Time
                                        ' Rounds 1000 / Cycle to one decimal. Cycle 3 gives
                                        ' 333.33, times 10 is 3333.3, CInt makes 3333, and divided
                                        ' by 10 it is 333.3. A Cycle of 0 gives Infinity, CInt
                                        ' throws, and the method returns False.
                                        Frequency = CInt(1000 / (Cycle) * 10) / 10
                                    Case srs(k).Contains("COUNT")
                                        DispenseCount = CInt(srs(k).Substring(7, 4))
                                    Case srs(k).Contains("Stroke")
                                        Stroke = CInt(srs(k).Substring(15, 4))
                                    Case srs(k).Contains("Up Ramp Time")
                                        CloseRamp = srs(k).Substring(15, 7)
                                    Case srs(k).Contains("Dwn Ramp Time")
                                        OpenRamp = srs(k).Substring(15, 7)
                                    Case srs(k).Contains("Close Voltage")
                                        CloseVoltage = CInt(srs(k).Substring(15, 3))
                                    Case srs(k).Contains("Numb Shots")
                                        ' Ready is set before ShotsCount is converted, but a
                                        ' failed conversion here still ends the call with False
                                        ' through the Catch.
                                        Ready = True
                                        ShotsCount = CInt(srs(k).Substring(15, 10))

                                End Select
                            Next
                            ' Polling stops after the first complete reply, whether or not it had
                            ' every line, and Ready decides below whether this attempt counts.
                            Exit For
                        Else
                            ' The thread sleeps only on a miss, so a hit leaves the loop at once.
                            Thread.Sleep(1)
                        End If
                    Next
                    ' The call fails only after the last attempt, and each earlier failure falls
                    ' through to the next send.
                    If Ready Then
                        ALM = False
                        Return True
                    ElseIf i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                Next

                ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' An exception ends the whole call with False and leaves ALM as it was, unlike running
            ' out of attempts.
            Return False
        Finally
            ' The Finally runs on every exit, including the Return inside the loop, so Busy goes
            ' back to 0 and RunTime is written each time.
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try


    End Function

    ''' <summary>
    ''' Follows the same pattern as ReadyValveStatus with "&lt;3rhtr". Success needs a "STACK" line,
    ''' and the "MODE" line gives 使能 for ON or 无效 for OFF.
    ''' </summary>
    Public Function ReadyHeaterStatus() As Boolean
        Dim Ready As Boolean
        Dim srs() As String
        Dim Data As String = ""
        Dim Command As String
        Try
            If Me.IsOpen Then
                Do Until Interlocked.Exchange(Busy, 1) = 0
                    Thread.Sleep(1)
                Loop
                St.Reset()
                St.Start()
                Command = "<3rhtr" + vbCrLf
                For i As Integer = 0 To RepeatCount
                    Me.DiscardInBuffer() : Ack_Str = ""
                    Me.DiscardOutBuffer()
                    Me.Write(Command)
                    Thread.Sleep(Delay)
                    For j As Integer = 0 To ReturnDelay - 1
                        If CRC_Return(Data) Then
                            srs = Split(Data, vbCrLf)
                            For k As Integer = 0 To srs.Length - 1
                                Select Case True
                                    Case srs(k).Contains("MODE") And srs(k).Contains("ON")
                                        HeaterStatus = HeaterStatusType.使能
                                    Case srs(k).Contains("MODE") And srs(k).Contains("OFF")
                                        HeaterStatus = HeaterStatusType.无效
                                    Case srs(k).Contains("SET")
                                        ' Each temperature is five characters at a fixed column:
                                        ' from index 6 for SET and ACT, and from index 8 for
                                        ' STACK.
                                        TemperatureSV = srs(k).Substring(6, 5)
                                    Case srs(k).Contains("ACT")
                                        Temperature = srs(k).Substring(6, 5)
                                    Case srs(k).Contains("STACK")
                                        ' Ready is set before StackTemperature is converted, and a
                                        ' conversion failure still returns False through the
                                        ' Catch.
                                        Ready = True
                                        StackTemperature = srs(k).Substring(8, 5)
                                End Select
                            Next
                            Exit For
                        Else
                            Thread.Sleep(1)
                        End If
                    Next
                    ' As in the valve read, there are RepeatCount + 1 sends in all before the call
                    ' fails with ALM set.
                    If Ready Then
                        ALM = False
                        Return True
                    ElseIf i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                Next

                ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try


    End Function
    ''' <summary>
    ''' Sends "arst" and hands back the reply body through Alarm. Any complete reply counts,
    ''' whatever it says, and Alarm is left unchanged when every attempt fails.
    ''' </summary>
    Public Function ReadyAlarm(ByRef Alarm As String) As Boolean
        Dim Ready As Boolean
        Dim Data As String = ""
        Dim Command As String
        Try
            If Me.IsOpen Then
                Do Until Interlocked.Exchange(Busy, 1) = 0
                    Thread.Sleep(1)
                Loop
                St.Reset()
                St.Start()
                Command = "arst" + vbCrLf
                For i As Integer = 0 To RepeatCount
                    Me.DiscardInBuffer() : Ack_Str = ""
                    Me.DiscardOutBuffer()
                    Me.Write(Command)
                    Thread.Sleep(Delay)
                    For j As Integer = 0 To ReturnDelay - 1
                        If CRC_Return(Data) Then
                            ' A multi-line reply comes back with its inner CR LF pairs intact.
                            Alarm = Data
                            Ready = True
                            Exit For
                        Else
                            Thread.Sleep(1)
                        End If
                    Next
                    If Ready Then
                        ALM = False
                        Return True
                    ElseIf i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                Next

                ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try


    End Function
    ''' <summary>
    ''' Sends the enum's number before "drv1" and accepts any reply that names a mode. Mode is taken
    ''' from the reply, so a reply naming a mode other than Value still counts as success, and Mode
    ''' then holds the reported mode.
    ''' </summary>
    Public Function SetMode(Value As ModeType) As Boolean
        Dim Ready As Boolean
        Dim Data As String = ""
        Dim Command As String
        Try
            If Me.IsOpen Then
                Do Until Interlocked.Exchange(Busy, 1) = 0
                    Thread.Sleep(1)
                Loop
                St.Reset()
                St.Start()
                ' Timed gives "1drv1" and Continuous gives "3drv1".
                Command = CType(Value, UInt32) & "drv1" & vbCrLf
                For i As Integer = 0 To RepeatCount
                    Me.DiscardInBuffer() : Ack_Str = ""
                    Me.DiscardOutBuffer()
                    Me.Write(Command)
                    Thread.Sleep(Delay)
                    For j As Integer = 0 To ReturnDelay - 1
                        If CRC_Return(Data) Then
                            ' The tests run on the whole reply and the first match wins, so a
                            ' reply holding both "TIME" and "CONT" sets Timed.
                            Select Case True
                                Case Data.Contains("TIME")
                                    Ready = True
                                    Mode = ModeType.Timed
                                Case Data.Contains("PURG")
                                    Ready = True
                                    Mode = ModeType.Purege
                                Case Data.Contains("CONT")
                                    Ready = True
                                    Mode = ModeType.Continuous
                            End Select
                            Exit For
                        Else
                            Thread.Sleep(1)
                        End If
                    Next
                    If Ready Then
                        ALM = False
                        Return True
                    ElseIf i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                Next

                ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try


    End Function
    ''' <summary>
    ''' Sends the count as at least four digits before "dcn1", and succeeds only when the reply
    ''' echoes the same digits.
    ''' </summary>
    Public Function SetDispenseCount(Value As UShort) As Boolean
        Dim Ready As Boolean
        Dim DesData As Boolean = True
        Dim Data As String = ""
        Dim Command As String
        Try
            If Me.IsOpen Then
                Do Until Interlocked.Exchange(Busy, 1) = 0
                    Thread.Sleep(1)
                Loop
                St.Reset()
                St.Start()
                ' The "####0000" pattern pads to four digits, so 25 becomes "0025dcn1" and 65535
                ' stays "65535dcn1".
                Command = Strings.Format(CType(Value, UInt32), "####0000") & "dcn1" & vbCrLf
                For i As Integer = 0 To RepeatCount
                    Me.DiscardInBuffer() : Ack_Str = ""
                    Me.DiscardOutBuffer()
                    Me.Write(Command)
                    Thread.Sleep(Delay)
                    For j As Integer = 0 To ReturnDelay - 1
                        If CRC_Return(Data) Then
                            ' DesData is never reassigned from True, so this only tests that the
                            ' reply contains the padded number. A complete reply without it ends
                            ' this attempt, and the command is sent again.
                            If DesData = Data.Contains(Strings.Format(CType(Value, UInt32), "####0000")) Then
                                DispenseCount = Value
                                Ready = True
                            End If
                            Exit For
                        Else
                            Thread.Sleep(1)
                        End If
                    Next
                    If Ready Then
                        ALM = False
                        Return True
                    ElseIf i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                Next

                ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try


    End Function
    ''' <summary>
    ''' Sends the time with two decimals before "ont1". Any complete reply counts, because the reply
    ''' is not compared with the value, and ON_Time stores Value itself rather than the rounded text
    ''' that was sent.
    ''' </summary>
    Public Function SetON_Time(Value As Double) As Boolean
        Dim Ready As Boolean
        Dim Data As String = ""
        Dim Command As String
        Try
            If Me.IsOpen Then
                Do Until Interlocked.Exchange(Busy, 1) = 0
                    Thread.Sleep(1)
                Loop
                St.Reset()
                St.Start()
                ' The whole part is padded to four digits, and the fraction is scaled by 100 and
                ' rounded to two digits. So 1.25 gives "0001.25ont1" and 12.5 gives "0012.50ont1".
                Command = Strings.Format(Int(Value), "####0000") & "." & Strings.Format((Value - Int(Value)) * 100, "##00") & "ont1" & vbCrLf
                For i As Integer = 0 To RepeatCount
                    Me.DiscardInBuffer() : Ack_Str = ""
                    Me.DiscardOutBuffer()
                    Me.Write(Command)
                    Thread.Sleep(Delay)
                    For j As Integer = 0 To ReturnDelay - 1
                        If CRC_Return(Data) Then
                            ON_Time = Value
                            Ready = True
                            Exit For
                        Else
                            Thread.Sleep(1)
                        End If
                    Next
                    If Ready Then
                        ALM = False
                        Return True
                    ElseIf i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                Next

                ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try


    End Function
    ''' <summary>
    ''' Works like SetON_Time with "oft1". OFF_Time is set to Value, while Cycle and Frequency stay
    ''' as last read.
    ''' </summary>
    Public Function SetOFF_Time(Value As Double) As Boolean
        Dim Ready As Boolean
        Dim Data As String = ""
        Dim Command As String
        Try
            If Me.IsOpen Then
                Do Until Interlocked.Exchange(Busy, 1) = 0
                    Thread.Sleep(1)
                Loop
                St.Reset()
                St.Start()
                ' For example, 3.5 gives "0003.50oft1".
                Command = Strings.Format(Int(Value), "####0000") & "." & Strings.Format((Value - Int(Value)) * 100, "##00") & "oft1" & vbCrLf
                For i As Integer = 0 To RepeatCount
                    Me.DiscardInBuffer() : Ack_Str = ""
                    Me.DiscardOutBuffer()
                    Me.Write(Command)
                    Thread.Sleep(Delay)
                    For j As Integer = 0 To ReturnDelay - 1
                        If CRC_Return(Data) Then
                            OFF_Time = Value
                            Ready = True
                            Exit For
                        Else
                            Thread.Sleep(1)
                        End If
                    Next
                    If Ready Then
                        ALM = False
                        Return True
                    ElseIf i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                Next

                ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try


    End Function
    ''' <summary>
    ''' Sends "1cycl" for True or "0cycl" for False, and succeeds only when the reply reports the
    ''' requested state.
    ''' </summary>
    Public Function ValveON_OFF(Value As Boolean) As Boolean
        Dim Ready As Boolean
        Dim Data As String = ""
        Dim Command As String
        Try
            If Me.IsOpen Then
                Do Until Interlocked.Exchange(Busy, 1) = 0
                    Thread.Sleep(1)
                Loop
                St.Reset()
                St.Start()
                ' In Visual Basic, CType(True, Int32) is -1, so Math.Abs turns it into 1, and
                ' False gives 0.
                Command = Math.Abs(CType(Value, Int32)) & "cycl" & vbCrLf
                For i As Integer = 0 To RepeatCount
                    Me.DiscardInBuffer() : Ack_Str = ""
                    Me.DiscardOutBuffer()
                    Me.Write(Command)
                    Thread.Sleep(Delay)
                    For j As Integer = 0 To ReturnDelay - 1
                        If CRC_Return(Data) Then
                            ' The whole reply is searched and "ON" is tested first, so a reply
                            ' that contains "ON" is taken as on even if it also contains "OFF".
                            Select Case True
                                Case Data.Contains("ON")
                                    If Value Then Ready = True
                                Case Data.Contains("OFF")
                                    If Value = False Then Ready = True
                            End Select
                            Exit For
                        Else
                            Thread.Sleep(1)
                        End If
                    Next
                    If Ready Then
                        ALM = False
                        Return True
                    ElseIf i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                Next

                ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try


    End Function
    ''' <summary>
    ''' Works like ValveON_OFF with "dpwr", sending "1dpwr" for True and "0dpwr" for False. It
    ''' succeeds only when the reply shows the requested state.
    ''' </summary>
    Public Function ValvePowerON_OFF(Value As Boolean) As Boolean
        Dim Ready As Boolean
        Dim Data As String = ""
        Dim Command As String
        Try
            If Me.IsOpen Then
                Do Until Interlocked.Exchange(Busy, 1) = 0
                    Thread.Sleep(1)
                Loop
                St.Reset()
                St.Start()
                Command = Math.Abs(CType(Value, Int32)) & "dpwr" & vbCrLf
                For i As Integer = 0 To RepeatCount
                    Me.DiscardInBuffer() : Ack_Str = ""
                    Me.DiscardOutBuffer()
                    Me.Write(Command)
                    Thread.Sleep(Delay)
                    For j As Integer = 0 To ReturnDelay - 1
                        If CRC_Return(Data) Then
                            ' As in ValveON_OFF, "ON" is tested first across the whole reply.
                            Select Case True
                                Case Data.Contains("ON")
                                    If Value Then Ready = True
                                Case Data.Contains("OFF")
                                    If Value = False Then Ready = True
                            End Select
                            Exit For
                        Else
                            Thread.Sleep(1)
                        End If
                    Next
                    If Ready Then
                        ALM = False
                        Return True
                    ElseIf i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                Next

                ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try


    End Function
    ''' <summary>
    ''' Sends the numeric HeaterStatusType before "chtr", so 使能 goes out as "1chtr", and sets
    ''' HeaterStatus from the reply. Any reply with "ON" or "OFF" counts, even when it differs from
    ''' Value.
    ''' </summary>
    Public Function SetHeaterMode(Value As HeaterStatusType) As Boolean
        Dim Ready As Boolean
        Dim Data As String = ""
        Dim Command As String
        Try
            If Me.IsOpen Then
                Do Until Interlocked.Exchange(Busy, 1) = 0
                    Thread.Sleep(1)
                Loop
                St.Reset()
                St.Start()
                Command = CType(Value, UInt32) & "chtr" & vbCrLf
                For i As Integer = 0 To RepeatCount
                    Me.DiscardInBuffer() : Ack_Str = ""
                    Me.DiscardOutBuffer()
                    Me.Write(Command)
                    Thread.Sleep(Delay)
                    For j As Integer = 0 To ReturnDelay - 1
                        If CRC_Return(Data) Then
                            Select Case True
                                ' Here "OFF" is tested before "ON", the reverse of the valve
                                ' methods, so a reply containing both sets 无效.
                                Case Data.Contains("OFF")
                                    Ready = True
                                    HeaterStatus = HeaterStatusType.无效
                                Case Data.Contains("ON")
                                    Ready = True
                                    HeaterStatus = HeaterStatusType.使能
                            End Select
                            Exit For
                        Else
                            Thread.Sleep(1)
                        End If
                    Next
                    If Ready Then
                        ALM = False
                        Return True
                    ElseIf i = RepeatCount Then
                        ALM = True
                        Return False
                    End If

                Next
                ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try


    End Function
    ''' <summary>
    ''' Sends the set point with one decimal place before "stmp". TemperatureSV is updated only when
    ''' the reply contains the same text.
    ''' </summary>
    Public Function SetHeaterTem(Value As Double) As Boolean
        Dim Ready As Boolean
        Dim DesData As Boolean = True
        Dim Data As String = ""
        Dim Command As String
        Try
            If Me.IsOpen Then
                Do Until Interlocked.Exchange(Busy, 1) = 0
                    Thread.Sleep(1)
                Loop
                St.Reset()
                St.Start()
                ' The whole part is padded to three digits, and the fraction is scaled by 10 and
                ' rounded to one digit. So 35.5 gives "035.5stmp", 35.47 gives "035.5stmp" and 8
                ' gives "008.0stmp".
                Command = Strings.Format(Int(Value), "###000") & "." & Strings.Format((Value - Int(Value)) * 10, "#0") & "stmp" & vbCrLf
                For i As Integer = 0 To RepeatCount
                    Me.DiscardInBuffer() : Ack_Str = ""
                    Me.DiscardOutBuffer()
                    Me.Write(Command)
                    Thread.Sleep(Delay)
                    For j As Integer = 0 To ReturnDelay - 1
                        If CRC_Return(Data) Then
                            ' The text is rebuilt from Value, so the reply must echo a string such
                            ' as "035.5". A complete reply without it ends the attempt and causes
                            ' a resend.
                            If DesData = Data.Contains(Strings.Format(Int(Value), "###000") & "." & Strings.Format((Value - Int(Value)) * 10, "#0")) Then
                                TemperatureSV = Value
                                Ready = True
                            End If
                            Exit For
                        Else
                            Thread.Sleep(1)
                        End If
                    Next
                    If Ready Then
                        ALM = False
                        Return True
                    ElseIf i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                Next

                ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try


    End Function
    ''' <summary>
    ''' Sends the stroke padded to at least three digits before "strk", so 50 goes out as "050strk".
    ''' Stroke is set to Value only when the reply contains that padded number.
    ''' </summary>
    Public Function SetStroke(Value As UShort) As Boolean
        Dim Ready As Boolean
        Dim DesData As Boolean = True
        Dim Data As String = ""
        Dim Command As String
        Try
            If Me.IsOpen Then
                Do Until Interlocked.Exchange(Busy, 1) = 0
                    Thread.Sleep(1)
                Loop
                St.Reset()
                St.Start()
                Command = Strings.Format(CType(Value, UInt32), "###000") & "strk" & vbCrLf
                For i As Integer = 0 To RepeatCount
                    Me.DiscardInBuffer() : Ack_Str = ""
                    Me.DiscardOutBuffer()
                    Me.Write(Command)
                    Thread.Sleep(Delay)
                    For j As Integer = 0 To ReturnDelay - 1
                        If CRC_Return(Data) Then
                            If DesData = Data.Contains(Strings.Format(CType(Value, UInt32), "###000")) Then
                                Stroke = Value
                                Ready = True
                            End If
                            Exit For
                        Else
                            Thread.Sleep(1)
                        End If
                    Next
                    If Ready Then
                        ALM = False
                        Return True
                    ElseIf i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                Next

                ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try


    End Function
    ''' <summary>
    ''' Works like SetStroke with "volp". 12 goes out as "012volp", and CloseVoltage is set only
    ''' when the reply contains "012".
    ''' </summary>
    Public Function SetCloseVoltage(Value As UShort) As Boolean
        Dim Ready As Boolean
        Dim DesData As Boolean = True
        Dim Data As String = ""
        Dim Command As String
        Try
            If Me.IsOpen Then
                Do Until Interlocked.Exchange(Busy, 1) = 0
                    Thread.Sleep(1)
                Loop
                St.Reset()
                St.Start()
                Command = Strings.Format(CType(Value, UInt32), "###000") & "volp" & vbCrLf
                For i As Integer = 0 To RepeatCount
                    Me.DiscardInBuffer() : Ack_Str = ""
                    Me.DiscardOutBuffer()
                    Me.Write(Command)
                    Thread.Sleep(Delay)
                    For j As Integer = 0 To ReturnDelay - 1
                        If CRC_Return(Data) Then
                            If DesData = Data.Contains(Strings.Format(CType(Value, UInt32), "###000")) Then
                                CloseVoltage = Value
                                Ready = True
                            End If
                            Exit For
                        Else
                            Thread.Sleep(1)
                        End If
                    Next
                    If Ready Then
                        ALM = False
                        Return True
                    ElseIf i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                Next

                ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try


    End Function
    ''' <summary>
    ''' Sends a whole number padded to four digits before "opnt", so 250 goes out as "0250opnt", and
    ''' needs the reply to contain "0250".
    ''' </summary>
    Public Function SetOpenRamp(Value As UShort) As Boolean
        Dim Ready As Boolean
        Dim DesData As Boolean = True
        Dim Data As String = ""
        Dim Command As String
        Try
            If Me.IsOpen Then
                Do Until Interlocked.Exchange(Busy, 1) = 0
                    Thread.Sleep(1)
                Loop
                St.Reset()
                St.Start()
                Command = Strings.Format(CType(Value, UInt32), "####0000") & "opnt" & vbCrLf
                For i As Integer = 0 To RepeatCount
                    Me.DiscardInBuffer() : Ack_Str = ""
                    Me.DiscardOutBuffer()
                    Me.Write(Command)
                    Thread.Sleep(Delay)
                    For j As Integer = 0 To ReturnDelay - 1
                        If CRC_Return(Data) Then
                            If DesData = Data.Contains(Strings.Format(CType(Value, UInt32), "####0000")) Then
                                ' The value is stored divided by 1000, so 250 becomes 0.25, and
                                ' the Double division keeps the fraction.
                                OpenRamp = Value / 1000
                                Ready = True
                            End If
                            Exit For
                        Else
                            Thread.Sleep(1)
                        End If
                    Next
                    If Ready Then
                        ALM = False
                        Return True
                    ElseIf i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                Next

                ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try


    End Function
    ''' <summary>
    ''' Works like SetOpenRamp with "clst". 1500 goes out as "1500clst" and sets CloseRamp to 1.5.
    ''' </summary>
    Public Function SetCloseRamp(Value As UShort) As Boolean
        Dim Ready As Boolean
        Dim DesData As Boolean = True
        Dim Data As String = ""
        Dim Command As String
        Try
            If Me.IsOpen Then
                Do Until Interlocked.Exchange(Busy, 1) = 0
                    Thread.Sleep(1)
                Loop
                St.Reset()
                St.Start()
                Command = Strings.Format(CType(Value, UInt32), "####0000") & "clst" & vbCrLf
                For i As Integer = 0 To RepeatCount
                    Me.DiscardInBuffer() : Ack_Str = ""
                    Me.DiscardOutBuffer()
                    Me.Write(Command)
                    Thread.Sleep(Delay)
                    For j As Integer = 0 To ReturnDelay - 1
                        If CRC_Return(Data) Then
                            If DesData = Data.Contains(Strings.Format(CType(Value, UInt32), "####0000")) Then
                                CloseRamp = Value / 1000
                                Ready = True
                            End If
                            Exit For
                        Else
                            Thread.Sleep(1)
                        End If
                    Next
                    If Ready Then
                        ALM = False
                        Return True
                    ElseIf i = RepeatCount Then
                        ALM = True
                        Return False
                    End If
                Next

                ALM = False
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            Interlocked.Exchange(Busy, 0)
            St.Stop()
            RunTime = St.ElapsedMilliseconds
            St.Reset()
        End Try


    End Function
End Class
