Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.VisualBasic.CompilerServices
Imports Wmx.PLC_Server

Public Class ToolPort
    Inherits SerialPort

    ''' <summary>
    ''' MaxUnitThread (100) sizes both UnitArray and CommandStr. It is also the split point in the
    ''' bit commands: an address whose CHData.CH is below 100 goes to PLC.X, and 100 to 199 goes to
    ''' PLC.Y. StartListen also uses it as a 100 ms sleep whenever a slot is busy or the network is
    ''' down.
    ''' </summary>
    Const MaxUnitThread = 100
    ''' <summary>
    ''' IPAdd and port must be set before LoadListen, which builds the TcpListener from them. On
    ''' every pass, StartListen also compares IPAdd's address family with the host's own addresses,
    ''' so IPAdd must not be left Nothing.
    ''' </summary>
    Public IPAdd As IPAddress
    Public port As Integer = 8501
    ''' <summary>
    ''' History receives every line passed to AddMsg from both the serial and the TCP paths. Because
    ''' it is Shared, all ToolPort instances log into the same list.
    ''' </summary>
    Public Shared Property History As New RunnelList(Of String)(50)
    '侦听套接字 
    Dim sckLis As TcpListener
    ''' <summary>
    ''' LisThread runs StartListen. RestartListen assigns a fresh Thread here instead of restarting
    ''' the old one, because a .NET Thread object can be started once only.
    ''' </summary>
    Dim LisThread As Thread

    '全局停止 退出标志 
    Dim StopLis As Boolean
    ''' <summary>
    ''' UnitArray has one slot per accepted client, and a slot is Nothing when free. StartListen
    ''' stores a new socket in the first free slot and hands that index to Receive, which closes the
    ''' socket and sets the slot back to Nothing when the client leaves.
    ''' </summary>
    Private ReadOnly UnitArray(MaxUnitThread - 1) As Socket

    ''' <summary>
    ''' Ack_Str holds serial characters until a carriage return arrives. ExecuteTCP also loads a
    ''' whole TCP line into it before calling ExecuteRC232. ExecuteRC232 takes the text and clears
    ''' the field, so the field is shared between both transports.
    ''' </summary>
    Dim Ack_Str As String

    Private Structure MG_Type
        Public Type As String
        Public Addr As UInt16
        Public DTType As String
    End Structure

    Private ReadOnly MG_B As New List(Of MG_Type)
    Private ReadOnly MG_D As New List(Of MG_Type)
    ''' <summary>
    ''' S is the write index into CommandStr. ExecuteRC232 resets it to 0 once it reaches
    ''' CommandStr.Length (100), so the array keeps the most recent 100 command lines in ring order.
    ''' </summary>
    Private S As Integer, S1 As Integer

    ''' <summary>
    ''' SetLocalTime is the Win32 kernel32 call that sets the machine's local clock from a
    ''' SYSTEMTIME-shaped structure. The WRT command fills an FSSYSTEMTIME and passes it here by
    ''' reference.
    ''' </summary>
    Private Declare Function SetLocalTime Lib "kernel32" (ByRef lpSystemTime As FSSYSTEMTIME) As Long

    ''' <summary>
    ''' IsNetworkAlive reports whether the machine currently has a network connection. StartListen
    ''' tries to accept a client only while it returns True; otherwise it sleeps 100 ms and loops.
    ''' </summary>
    Private Declare Function IsNetworkAlive Lib "sensapi.dll" (Optional ByRef connectionDescription As Integer = 0) As Boolean

    ''' <summary>
    ''' The constructor only configures the port and does not open it, so SerialPort_Open must be
    ''' called before anything is received. A PortNum of 3 gives "COM3" at 9600 baud with 8 data
    ''' bits, even parity and one stop bit. MyDataReceived is attached to DataReceived, which
    ''' SerialPort raises on a worker thread.
    ''' </summary>
    Public Sub New(ByVal PortNum As UInt16)
        Me.PortName = "COM" & PortNum                '通信端口
        Me.BaudRate = 9600                           '波特率
        Me.DataBits = 8                              '数据位
        Me.Parity = Parity.Even                      '偶校验
        Me.StopBits = StopBits.One                   '停止位
        AddHandler Me.DataReceived, AddressOf MyDataReceived
    End Sub

    ''' <summary>
    ''' If the port is already open, it is closed and reopened, so the method can be called again
    ''' after settings change. Ack_Str is cleared so that a half-received line from the earlier
    ''' session is not glued onto the first new command. Any exception, such as a missing or busy
    ''' port, returns False without logging.
    ''' </summary>
    Public Function SerialPort_Open() As Boolean
        Try
            If Me.IsOpen = True Then Me.Close()
            Me.Open()
            AddMsg("打开串口" + PortName)
            Ack_Str = ""
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Sub SerialPort_Close()
        Try
            If Me.IsOpen = True Then Me.Close()
            AddMsg("打开串口" + PortName)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Reads whatever bytes are buffered, appends them as characters to Ack_Str, and dispatches
    ''' once the collected text ends in CR. A command can arrive across several DataReceived events,
    ''' with Ack_Str carrying the partial text between them. Example: "RD R0" arrives, then "005"
    ''' plus CR, so Ack_Str becomes "RD R0005" plus CR and ExecuteRC232 runs.
    ''' </summary>
    Private Sub MyDataReceived()
        Try
            If Me.BytesToRead > 0 Then
                ' The buffer is sized from BytesToRead at this moment. Bytes that land after this
                ' read are left for the next DataReceived event.
                Dim tmp(Me.BytesToRead - 1) As Byte '定义接收缓冲区数组
                Me.Read(tmp, 0, Me.BytesToRead)
                For i As Integer = 0 To tmp.Length - 1
                    ' A zero byte throws away everything collected so far and also ignores the
                    ' rest of this chunk.
                    If tmp(i) = &H0 Then
                        Ack_Str = ""
                        Exit For
                    End If
                    ' Chr maps each byte to one character, which suits the single-byte ASCII
                    ' commands this protocol uses.
                    Ack_Str &= Chr(tmp(i))
                Next
                ' Dispatch happens only when the very last collected character is CR. If a chunk
                ' has a CR followed by more text, nothing runs until a later chunk ends in CR, and
                ' then the whole accumulated text is handled as one line.
                If Ack_Str.Length > 0 AndAlso Ack_Str(Ack_Str.Length - 1) = vbCr Then
                    ExecuteRC232()
                End If
            End If
        Catch ex As Exception
            ' ExecuteRC232 signals protocol errors by throwing ArgumentException with the code as
            ' its message. For a serial command ReplySocket is Nothing, so the code goes back out
            ' of the serial port, for example E1 plus CRLF. Any other exception, such as a failed
            ' number conversion, produces no reply.
            Select Case ex.Message
                Case "E0", "E1", "E2", "E4", "E5", "E6"
                    Write_Data(ex.Message & vbCrLf)
            End Select
        End Try
    End Sub
    ''' <summary>
    ''' This is the command interpreter for both transports, and it expects Ack_Str to end in CR. It
    ''' stores the line in CommandStr, clears Ack_Str, and first matches fixed commands by exact
    ''' text. Anything else is split on spaces, with word 0 as the opcode, word 1 as the device
    ''' address and later words as count or values. Replies go through Write_Data, which picks
    ''' serial or TCP from ReplySocket. Failures are thrown as ArgumentException "E0" (address out
    ''' of range) or "E1" (wrong argument count, count out of range or unknown address form).
    ''' </summary>
    Private Sub ExecuteRC232()
        If S >= CommandStr.Length Then S = 0
        CommandStr(S) = Ack_Str
        S += 1

        Dim Str, StrA, StrB, StrC, StrD As String
        Str = Ack_Str
        ' Ack_Str is cleared before any command work, so the serial handler starts its next line
        ' empty even if this command throws.
        Ack_Str = ""
        AddMsg("ReadRC232:" & Str)
        ' Each fixed command includes its CR terminator. So "CR" plus CR matches, but "CR" with a
        ' trailing space falls through to the split path below.
        Select Case Str
            Case ("CR" & vbCr) : Write_Data("CC" & vbCrLf)
            ' CQ queues the "CF" reply first and then sets the port back to 9600 baud.
            Case ("CQ" & vbCr) : Write_Data("CF" & vbCrLf) : BaudRate = 9600
            ' SP 0 to SP 4 select 9600, 19200, 38400, 57600 or 115200 baud. The rate changes
            ' before "OK" is written, so the reply already goes out at the new rate. Sent over
            ' TCP, these commands still change the serial port's rate.
            Case ("SP 0" & vbCr) : BaudRate = 9600 : Write_Data("OK" & vbCrLf)
            Case ("SP 1" & vbCr) : BaudRate = 19200 : Write_Data("OK" & vbCrLf)
            Case ("SP 2" & vbCr) : BaudRate = 38400 : Write_Data("OK" & vbCrLf)
            Case ("SP 3" & vbCr) : BaudRate = 57600 : Write_Data("OK" & vbCrLf)
            Case ("SP 4" & vbCr) : BaudRate = 115200 : Write_Data("OK" & vbCrLf)
            Case ("?K" & vbCr) : Write_Data("50" & vbCrLf)
            ' ?E answers "000" while PLC.PLCRun is True and "122" otherwise.
            Case ("?E" & vbCr) : If PLC.PLCRun = True Then Write_Data("000" & vbCrLf) Else Write_Data("122" & vbCrLf)
            ' In VB, CInt(True) is -1, so Math.Abs turns a Boolean into 1 or 0. Every bit read
            ' below uses the same idiom.
            Case ("?M" & vbCr) : Write_Data(Math.Abs(CInt(PLC.Runing())) & vbCrLf)
            Case Else
                Dim CHData As CHData
                ' Drops the trailing CR before splitting on single spaces. Two adjacent spaces
                ' would create an empty token and shift every later argument by one position.
                StrA = Str.Remove(Str.Length - 1)
                Dim Val = Split(StrA, " ")
                ' A multi-word line whose opcode matches none of the cases below gets no reply at
                ' all. A single word that missed the fixed commands, such as "XYZ", throws E1 at
                ' the bottom.
                If Val.Length > 1 Then
                    Select Case Val(0)
                        ' WRT takes seven numbers after the opcode: year, month, day, hour,
                        ' minute, second and day of week. The year token is added to 2000. Any
                        ' other token count gives E1.
                        Case "WRT"
                            If Val.Length = 8 Then
                                Dim SysTime As FSSYSTEMTIME
                                SysTime.wYear = CShort(Val(1)) + 2000
                                SysTime.wMonth = CShort(Val(2))
                                SysTime.wDay = CShort(Val(3))
                                SysTime.wHour = CShort(Val(4))
                                SysTime.wMinute = CShort(Val(5))
                                SysTime.wSecond = CShort(Val(6))
                                SysTime.wDayofWeek = CShort(Val(7))
                                SetLocalTime(SysTime)
                                Write_Data("OK" & vbCrLf)
                            Else
                                Throw New ArgumentException("E1")
                            End If
                        ' STS sets Count consecutive bits to True. The address forms are tried in
                        ' this order: an "R" prefix or plain number, then "MR", then "T", then
                        ' "C". The T and C tests use Contains, so a token that has a T anywhere
                        ' and missed the earlier tests is treated as a timer address. A DM address
                        ' lands in Case Else and gets E1.
                        Case "STS"
                            If Val.Length = 3 Then
                                Select Case True
                                    Case Val(1).StartsWith("R"), IsNumeric(Val(1))
                                        If IsNumeric(Val(1)) Then StrA = Val(1) Else StrA = Val(1).Remove(0, 1)
                                        ' The last two digits are divided by 100 and added to the
                                        ' digits before them. For example, "R1205" becomes "1205",
                                        ' then 12 + 5/100 = 12.05. The text needs at least three
                                        ' characters: with "R05", Mid returns an empty string,
                                        ' CInt fails, and the serial handler sends no reply.
                                        CHData.Addr = CInt(Mid(StrA, 1, StrA.Length - 2)) + CInt(Mid(StrA, StrA.Length - 1, 2)) / 100
                                        Dim Count As Integer
                                        Count = CInt(Val(2))
                                        ' One to 16 bits per STS command; 0 or more than 16 throws
                                        ' E1.
                                        If Count = 0 Or Count > 16 Then Throw New ArgumentException("E1")
                                        Select Case True
                                            ' The branch is chosen from CHData.CH as derived from
                                            ' the Addr just assigned. Below 100 writes PLC.X, 100
                                            ' to 199 writes PLC.Y, and anything higher is E0.
                                            Case CHData.CH < MaxUnitThread
                                                For I As Integer = 0 To Count - 1
                                                    PLC.X(CHData.Addr) = True
                                                    ' Each pass writes the current address, then steps
                                                    ' to the next one by rebuilding Addr from CH and No
                                                    ' + 1, one hundredth further on.
                                                    CHData.Addr = CHData.CH + (CHData.No + 1) / 100
                                                Next
                                                Write_Data("OK" & vbCrLf)
                                            Case CHData.CH >= MaxUnitThread And CHData.CH < 200
                                                ' The Y range is addressed from zero, so 100 is
                                                ' taken off first. For example, 112.03 becomes 12.03
                                                ' before the first PLC.Y write.
                                                CHData.Addr = CHData.Addr - 100
                                                For I As Integer = 0 To Count - 1
                                                    PLC.Y(CHData.Addr) = True
                                                    CHData.Addr = CHData.CH + (CHData.No + 1) / 100
                                                Next
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    ' "MR" addresses drop two characters and then use the same
                                    ' two-digit split. The range test uses PLC.WR.Length, while
                                    ' the bits are written through PLC.R.
                                    Case Val(1).Contains("MR")
                                        StrA = Val(1).Remove(0, 2)
                                        CHData.Addr = CInt(Mid(StrA, 1, StrA.Length - 2)) + CInt(Mid(StrA, StrA.Length - 1, 2)) / 100
                                        Dim Count As Integer
                                        ' CUInt throws on a negative or non-numeric count. That
                                        ' exception is not one of the E codes, so over serial no
                                        ' reply is sent.
                                        Count = CUInt(Val(2))
                                        If Count < 1 Or Count > 16 Then Throw New ArgumentException("E1")
                                        Select Case True
                                            Case CHData.CH < PLC.WR.Length
                                                For I As Integer = 0 To Count - 1
                                                    PLC.R(CHData.Addr) = True
                                                    CHData.Addr = CHData.CH + (CHData.No + 1) / 100
                                                Next
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    ' For T and C, the rest of the token is a plain index, so "T5"
                                    ' gives 5. The loop writes indexes Addr through Addr + Count -
                                    ' 1: "STS T5 3" sets Out on T(5), T(6) and T(7).
                                    Case Val(1).Contains("T")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Dim Count As Integer
                                        Count = CUInt(Val(2))
                                        If Count < 1 Or Count > 16 Then Throw New ArgumentException("E1")
                                        Select Case True
                                            Case CHData.Addr < PLC.T.Length
                                                For I As Integer = 0 To Count - 1
                                                    PLC.T(CHData.Addr + I).Out = True
                                                Next
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    ' Same as the T case, but on the PLC.C array, up to 16
                                    ' entries.
                                    Case Val(1).Contains("C")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Dim Count As Integer
                                        Count = CUInt(Val(2))
                                        If Count < 1 Or Count > 16 Then Throw New ArgumentException("E1")
                                        Select Case True
                                            Case CHData.Addr < PLC.C.Length
                                                For I As Integer = 0 To Count - 1
                                                    PLC.C(CHData.Addr + I).Out = True
                                                Next
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Else
                                        Throw New ArgumentException("E1")
                                End Select
                            Else
                                Throw New ArgumentException("E1")
                            End If
                        ' ST sets a single bit or a single T or C Out flag to True, using the same
                        ' address forms and order as STS.
                        Case "ST"
                            If Val.Length = 2 Then
                                Select Case True
                                    Case Val(1).StartsWith("R"), IsNumeric(Val(1))
                                        If IsNumeric(Val(1)) Then StrA = Val(1) Else StrA = Val(1).Remove(0, 1)

                                        CHData.Addr = CInt(Mid(StrA, 1, StrA.Length - 2)) + CInt(Mid(StrA, StrA.Length - 1, 2)) / 100
                                        Select Case True
                                            Case CHData.CH < MaxUnitThread
                                                ' Addr is rebuilt from CH and No before the write.
                                                ' In the Y case just below, 100 is subtracted from
                                                ' CH, so "ST R11203" reaches PLC.Y at 12.03.
                                                CHData.Addr = CHData.CH + CHData.No / 100
                                                PLC.X(CHData.Addr) = True
                                                Write_Data("OK" & vbCrLf)
                                            Case CHData.CH >= MaxUnitThread And CHData.CH < 200
                                                CHData.Addr = CHData.CH - MaxUnitThread + CHData.No / 100
                                                PLC.Y(CHData.Addr) = True
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    ' MR single set: same address parsing as STS, range-checked
                                    ' against PLC.WR.Length and written to PLC.R.
                                    Case Val(1).Contains("MR")
                                        StrA = Val(1).Remove(0, 2)
                                        CHData.Addr = CInt(Mid(StrA, 1, StrA.Length - 2)) + CInt(Mid(StrA, StrA.Length - 1, 2)) / 100
                                        Select Case True
                                            Case CHData.CH < PLC.WR.Length
                                                PLC.R(CHData.Addr) = True
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("T")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Select Case True
                                            Case CHData.Addr < PLC.T.Length
                                                PLC.T(CHData.Addr).Out = True
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("C")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Select Case True
                                            Case CHData.Addr < PLC.C.Length
                                                PLC.C(CHData.Addr).Out = True
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Else
                                        Throw New ArgumentException("E1")
                                End Select
                            Else
                                Throw New ArgumentException("E1")
                            End If
                        ' RS is the mirror of ST: the same address forms and ranges, but the bit
                        ' or the T or C Out flag is set to False.
                        Case "RS"
                            If Val.Length = 2 Then
                                Select Case True
                                    Case Val(1).StartsWith("R"), IsNumeric(Val(1))
                                        If IsNumeric(Val(1)) Then StrA = Val(1) Else StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CInt(Mid(StrA, 1, StrA.Length - 2)) + CInt(Mid(StrA, StrA.Length - 1, 2)) / 100
                                        Select Case True
                                            Case CHData.CH < MaxUnitThread
                                                CHData.Addr = CHData.CH + CHData.No / 100
                                                PLC.X(CHData.Addr) = False
                                                Write_Data("OK" & vbCrLf)
                                            Case CHData.CH >= MaxUnitThread And CHData.CH < 200
                                                CHData.Addr = CHData.CH - MaxUnitThread + CHData.No / 100
                                                PLC.Y(CHData.Addr) = False
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("MR")
                                        StrA = Val(1).Remove(0, 2)
                                        CHData.Addr = CInt(Mid(StrA, 1, StrA.Length - 2)) + CInt(Mid(StrA, StrA.Length - 1, 2)) / 100
                                        Select Case True
                                            Case CHData.CH < PLC.WR.Length
                                                PLC.R(CHData.Addr) = False
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("T")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Select Case True
                                            Case CHData.Addr < PLC.T.Length
                                                PLC.T(CHData.Addr).Out = False
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("C")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Select Case True
                                            Case CHData.Addr < PLC.C.Length
                                                PLC.C(CHData.Addr).Out = False
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Else
                                        Throw New ArgumentException("E1")
                                End Select
                            Else
                                Throw New ArgumentException("E1")
                            End If

                        ' RSS is the mirror of STS: Count from 1 to 16 consecutive bits, or T or C
                        ' Out flags, are cleared to False, with the same per-step address advance.
                        Case "RSS"
                            If Val.Length = 3 Then
                                Select Case True
                                    Case Val(1).StartsWith("R"), IsNumeric(Val(1))
                                        If IsNumeric(Val(1)) Then StrA = Val(1) Else StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CInt(Mid(StrA, 1, StrA.Length - 2)) + CInt(Mid(StrA, StrA.Length - 1, 2)) / 100
                                        Dim Count As Integer
                                        Count = CUInt(Val(2))
                                        If Count < 1 Or Count > 16 Then Throw New ArgumentException("E1")
                                        Select Case True
                                            Case CHData.CH < MaxUnitThread
                                                For I As Integer = 0 To Count - 1
                                                    PLC.X(CHData.Addr) = False
                                                    CHData.Addr = CHData.CH + (CHData.No + 1) / 100
                                                Next
                                                Write_Data("OK" & vbCrLf)
                                            Case CHData.CH >= MaxUnitThread And CHData.CH < 200
                                                ' Same Y-range shift as in STS: 100 is taken off
                                                ' Addr before the loop walks forward.
                                                CHData.Addr = CHData.Addr - 100
                                                For I As Integer = 0 To Count - 1
                                                    PLC.Y(CHData.Addr) = False
                                                    CHData.Addr = CHData.CH + (CHData.No + 1) / 100
                                                Next
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("MR")
                                        StrA = Val(1).Remove(0, 2)
                                        CHData.Addr = CInt(Mid(StrA, 1, StrA.Length - 2)) + CInt(Mid(StrA, StrA.Length - 1, 2)) / 100
                                        Dim Count As Integer
                                        Count = CUInt(Val(2))
                                        If Count < 1 Or Count > 16 Then Throw New ArgumentException("E1")
                                        Select Case True
                                            Case CHData.CH < PLC.WR.Length
                                                For I As Integer = 0 To Count - 1
                                                    PLC.R(CHData.Addr) = False
                                                    CHData.Addr = CHData.CH + (CHData.No + 1) / 100
                                                Next
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("T")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Dim Count As Integer
                                        Count = CUInt(Val(2))
                                        If Count < 1 Or Count > 16 Then Throw New ArgumentException("E1")
                                        Select Case True
                                            Case CHData.Addr < PLC.T.Length
                                                For I As Integer = 0 To Count - 1
                                                    PLC.T(CHData.Addr + I).Out = False
                                                Next
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("C")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Dim Count As Integer
                                        Count = CUInt(Val(2))
                                        If Count < 1 Or Count > 16 Then Throw New ArgumentException("E1")
                                        Select Case True
                                            Case CHData.Addr < PLC.C.Length
                                                For I As Integer = 0 To Count - 1
                                                    PLC.C(CHData.Addr + I).Out = False
                                                Next
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Else
                                        Throw New ArgumentException("E1")
                                End Select
                            Else
                                Throw New ArgumentException("E1")
                            End If
                        ' RD reads one item. A bit answers "1" or "0". A T or C entry answers Out,
                        ' SV and EV joined by commas, with SV and EV zero-padded to 10 digits. A
                        ' DM word answers its U value padded to 5 digits.
                        Case "RD"
                            If Val.Length = 2 Then
                                Select Case True
                                    Case Val(1).StartsWith("R"), IsNumeric(Val(1))
                                        If IsNumeric(Val(1)) Then StrA = Val(1) Else StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CInt(Mid(StrA, 1, StrA.Length - 2)) + CInt(Mid(StrA, StrA.Length - 1, 2)) / 100
                                        Select Case True
                                            Case CHData.CH < MaxUnitThread
                                                CHData.Addr = CHData.CH + CHData.No / 100
                                                Write_Data(Math.Abs(CInt(PLC.X(CHData.Addr))) & vbCrLf)
                                            Case CHData.CH >= MaxUnitThread And CHData.CH < 200
                                                CHData.Addr = CHData.CH - MaxUnitThread + CHData.No / 100
                                                Write_Data(Math.Abs(CInt(PLC.Y(CHData.Addr))) & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("MR")
                                        StrA = Val(1).Remove(0, 2)
                                        CHData.Addr = CInt(Mid(StrA, 1, StrA.Length - 2)) + CInt(Mid(StrA, StrA.Length - 1, 2)) / 100
                                        ' Unlike the R path, the MR path rebuilds Addr from CH and
                                        ' No before reading PLC.R.
                                        CHData.Addr = CHData.CH + CHData.No / 100
                                        Select Case True
                                            Case CHData.CH < PLC.WR.Length
                                                Write_Data(Math.Abs(CInt(PLC.R(CHData.Addr))) & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("T")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Select Case True
                                            Case CHData.Addr < PLC.T.Length
                                                StrA = CStr(CUInt(PLC.T(CHData.Addr).SV))
                                                ' The padding loop runs 10 - Length times, adding
                                                ' one "0" in front each time. For example, Out True,
                                                ' SV 50 and EV 3 produce "1,0000000050,0000000003".
                                                If StrA.Length < 10 Then For I As Integer = StrA.Length To 9 Step 1 : StrA = "0" & StrA : Next
                                                StrB = CStr(CUInt(PLC.T(CHData.Addr).EV))
                                                If StrB.Length < 10 Then For I As Integer = StrB.Length To 9 Step 1 : StrB = "0" & StrB : Next
                                                StrA = Math.Abs(CInt(PLC.T(CHData.Addr).Out)) & "," & StrA & "," & StrB
                                                Write_Data(StrA & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("C")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Select Case True
                                            Case CHData.Addr < PLC.C.Length
                                                StrA = CStr(CUInt(PLC.C(CHData.Addr).SV))
                                                If StrA.Length < 10 Then For I As Integer = StrA.Length To 9 Step 1 : StrA = "0" & StrA : Next
                                                StrB = CStr(CUInt(PLC.C(CHData.Addr).EV))
                                                If StrB.Length < 10 Then For I As Integer = StrB.Length To 9 Step 1 : StrB = "0" & StrB : Next
                                                StrA = Math.Abs(CInt(PLC.C(CHData.Addr).Out)) & "," & StrA & "," & StrB
                                                Write_Data(StrA & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("DM")
                                        ' DM tokens may carry a ".U" suffix, which is removed
                                        ' before parsing, so "DM100.U" and "DM100" both give index
                                        ' 100.
                                        StrA = Val(1).Remove(0, 2).Replace(".U", "")
                                        CHData.Addr = CUInt(StrA)
                                        Select Case True
                                            Case CHData.Addr < PLC.DT.Length
                                                StrA = CStr(CUInt(PLC.DT(CHData.Addr).U))
                                                ' DM values are padded to five digits, so 42 is sent
                                                ' as "00042".
                                                If StrA.Length < 5 Then For I As Integer = StrA.Length To 4 Step 1 : StrA = "0" & StrA : Next
                                                Write_Data(StrA & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Else
                                        Throw New ArgumentException("E1")
                                End Select
                            Else
                                Throw New ArgumentException("E1")
                            End If
                        ' RDS reads Count consecutive items and joins them with single spaces.
                        ' Bits and DM words allow 1 to 256 items; T and C allow 1 to 64, since
                        ' each of their items is about 23 characters long.
                        Case "RDS"
                            If Val.Length = 3 Then
                                Select Case True
                                    Case Val(1).StartsWith("R"), IsNumeric(Val(1))
                                        If IsNumeric(Val(1)) Then StrA = Val(1) Else StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CInt(Mid(StrA, 1, StrA.Length - 2)) + CInt(Mid(StrA, StrA.Length - 1, 2)) / 100
                                        Dim Count As Integer
                                        Count = CUInt(Val(2))
                                        If Count < 1 Or Count > 256 Then Throw New ArgumentException("E1")

                                        Select Case True
                                            Case CHData.CH < MaxUnitThread
                                                For I As Integer = 0 To Count - 1
                                                    ' The first item starts StrA, and later items are
                                                    ' appended after a space. So "RDS R0000 3" might
                                                    ' return "1 0 0", with no leading or trailing
                                                    ' separator.
                                                    If I = 0 Then
                                                        StrA = Math.Abs(CInt(PLC.X(CHData.Addr)))
                                                    Else
                                                        StrA &= " " & Math.Abs(CInt(PLC.X(CHData.Addr)))
                                                    End If
                                                    CHData.Addr = CHData.CH + (CHData.No + 1) / 100
                                                Next
                                                Write_Data(StrA & vbCrLf)
                                            Case CHData.CH >= MaxUnitThread And CHData.CH < 200
                                                CHData.Addr = CHData.Addr - 100
                                                For I As Integer = 0 To Count - 1
                                                    If I = 0 Then
                                                        StrA = Math.Abs(CInt(PLC.Y(CHData.Addr)))
                                                    Else
                                                        StrA &= " " & Math.Abs(CInt(PLC.Y(CHData.Addr)))
                                                    End If
                                                    CHData.Addr = CHData.CH + (CHData.No + 1) / 100
                                                Next
                                                Write_Data(StrA & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("MR")
                                        StrA = Val(1).Remove(0, 2)
                                        CHData.Addr = CInt(Mid(StrA, 1, StrA.Length - 2)) + CInt(Mid(StrA, StrA.Length - 1, 2)) / 100
                                        Dim Count As Integer
                                        Count = CUInt(Val(2))
                                        If Count < 1 Or Count > 256 Then Throw New ArgumentException("E1")

                                        Select Case True
                                            Case CHData.CH < PLC.WR.Length
                                                For I As Integer = 0 To Count - 1
                                                    If I = 0 Then
                                                        StrA = Math.Abs(CInt(PLC.R(CHData.Addr)))
                                                    Else
                                                        StrA &= " " & Math.Abs(CInt(PLC.R(CHData.Addr)))
                                                    End If
                                                    CHData.Addr = CHData.CH + (CHData.No + 1) / 100
                                                Next
                                                Write_Data(StrA & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("T")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Dim Count As Integer
                                        Count = CUInt(Val(2))
                                        If Count < 1 Or Count > 64 Then Throw New ArgumentException("E1")
                                        Select Case True
                                            Case CHData.Addr < PLC.T.Length
                                                ' Each T entry uses the same "Out,SV,EV" layout as
                                                ' RD. The padding loops use I0 so they do not
                                                ' disturb the outer counter I.
                                                For I As Integer = 0 To Count - 1
                                                    If I = 0 Then
                                                        StrA = CStr(CUInt(PLC.T(CHData.Addr + I).SV))
                                                        If StrA.Length < 10 Then For I0 As Integer = StrA.Length To 9 Step 1 : StrA = "0" & StrA : Next
                                                        StrB = CStr(CUInt(PLC.T(CHData.Addr + I).EV))
                                                        If StrB.Length < 10 Then For I0 As Integer = StrB.Length To 9 Step 1 : StrB = "0" & StrB : Next
                                                        StrA = Math.Abs(CInt(PLC.T(CHData.Addr + I).Out)) & "," & StrA & "," & StrB
                                                    Else
                                                        StrC = CStr(CUInt(PLC.T(CHData.Addr + I).SV))
                                                        If StrC.Length < 10 Then For I0 As Integer = StrC.Length To 9 Step 1 : StrC = "0" & StrC : Next
                                                        StrD = CStr(CUInt(PLC.T(CHData.Addr + I).EV))
                                                        If StrD.Length < 10 Then For I0 As Integer = StrD.Length To 9 Step 1 : StrD = "0" & StrD : Next
                                                        StrA &= " " & Math.Abs(CInt(PLC.T(CHData.Addr + I).Out)) & "," & StrC & "," & StrD
                                                    End If
                                                Next
                                                Write_Data(StrA & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("C")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Dim Count As Integer
                                        Count = CUInt(Val(2))
                                        If Count < 1 Or Count > 64 Then Throw New ArgumentException("E1")
                                        Select Case True
                                            Case CHData.Addr < PLC.C.Length
                                                For I As Integer = 0 To Count - 1
                                                    If I = 0 Then
                                                        StrA = CStr(CUInt(PLC.C(CHData.Addr + I).SV))
                                                        If StrA.Length < 10 Then For I0 As Integer = StrA.Length To 9 Step 1 : StrA = "0" & StrA : Next
                                                        StrB = CStr(CUInt(PLC.C(CHData.Addr + I).EV))
                                                        If StrB.Length < 10 Then For I0 As Integer = StrB.Length To 9 Step 1 : StrB = "0" & StrB : Next
                                                        StrA = Math.Abs(CInt(PLC.C(CHData.Addr + I).Out)) & "," & StrA & "," & StrB
                                                    Else
                                                        StrC = CStr(CUInt(PLC.C(CHData.Addr + I).SV))
                                                        If StrC.Length < 10 Then For I0 As Integer = StrC.Length To 9 Step 1 : StrC = "0" & StrC : Next
                                                        StrD = CStr(CUInt(PLC.C(CHData.Addr + I).EV))
                                                        If StrD.Length < 10 Then For I0 As Integer = StrD.Length To 9 Step 1 : StrD = "0" & StrD : Next
                                                        StrA &= " " & Math.Abs(CInt(PLC.C(CHData.Addr + I).Out)) & "," & StrC & "," & StrD
                                                    End If
                                                Next
                                                Write_Data(StrA & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    ' Multiple DM read: indexes from Addr to Addr + Count - 1 of
                                    ' PLC.DT. Only the start index is compared with PLC.DT.Length.
                                    Case Val(1).Contains("DM")
                                        StrA = Val(1).Remove(0, 2).Replace(".U", "")
                                        CHData.Addr = CUInt(StrA)
                                        Dim Count As Integer
                                        Count = CUInt(Val(2))
                                        If Count < 1 Or Count > 256 Then Throw New ArgumentException("E1")

                                        Select Case True
                                            Case CHData.Addr < PLC.DT.Length
                                                For I As Integer = 0 To Count - 1
                                                    If I = 0 Then
                                                        StrA = CStr(CUInt(PLC.DT(CHData.Addr + I).U))
                                                        If StrA.Length < 5 Then For I0 As Integer = StrA.Length To 4 Step 1 : StrA = "0" & StrA : Next
                                                    Else
                                                        StrB = CStr(CUInt(PLC.DT(CHData.Addr + I).U))
                                                        If StrB.Length < 5 Then For I0 As Integer = StrB.Length To 4 Step 1 : StrB = "0" & StrB : Next
                                                        StrA &= " " & StrB
                                                    End If
                                                Next
                                                Write_Data(StrA & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Else
                                        Throw New ArgumentException("E1")
                                End Select
                            Else
                                Throw New ArgumentException("E1")
                            End If
                        ' WR writes one value from the third token: DM sets DT(index).U, and T or
                        ' C sets SV. The value goes through CUInt, so negative or non-numeric text
                        ' throws a conversion error rather than an E code.
                        Case "WR"
                            If Val.Length = 3 Then
                                Select Case True

                                    Case Val(1).Contains("DM")
                                        StrA = Val(1).Remove(0, 2).Replace(".U", "")
                                        CHData.Addr = CUInt(StrA)
                                        Select Case True
                                            Case CHData.Addr < PLC.DT.Length
                                                PLC.DT(CHData.Addr).U = CUInt(Val(2))
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("T")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Select Case True
                                            Case CHData.Addr < PLC.T.Length
                                                PLC.T(CHData.Addr).SV = CUInt(Val(2))
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("C")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Select Case True
                                            Case CHData.Addr < PLC.C.Length
                                                PLC.C(CHData.Addr).SV = CUInt(Val(2))
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Else
                                        Throw New ArgumentException("E1")
                                End Select
                            Else
                                Throw New ArgumentException("E1")
                            End If
                        ' The length test parses Val(2) as the count and needs at least 3 + count
                        ' tokens; extra tokens are ignored. For example, "WRS DM10 2 7 8" has 5
                        ' tokens, at least 3 + 2, so it sets DT(10).U = 7 and DT(11).U = 8. If
                        ' Val(2) is missing, the indexing throws before any E1 check.
                        Case "WRS"
                            If Val.Length >= 3 + CUInt(Val(2)) Then
                                Select Case True

                                    Case Val(1).Contains("DM")
                                        StrA = Val(1).Remove(0, 2).Replace(".U", "")
                                        CHData.Addr = CUInt(StrA)
                                        Dim Count As Integer
                                        Count = CUInt(Val(2))
                                        If Count < 1 Or Count > 256 Then Throw New ArgumentException("E1")
                                        Select Case True
                                            Case CHData.Addr < PLC.DT.Length
                                                For I As Integer = 0 To Count - 1
                                                    PLC.DT(CHData.Addr + I).U = CUInt(Val(3 + I))
                                                Next
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("T")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Dim Count As Integer
                                        Count = CUInt(Val(2))
                                        If Count < 1 Or Count > 64 Then Throw New ArgumentException("E1")
                                        Select Case True
                                            Case CHData.Addr < PLC.T.Length
                                                For I As Integer = 0 To Count - 1
                                                    PLC.T(CHData.Addr + I).SV = CUInt(Val(3 + I))
                                                Next
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("C")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Dim Count As Integer
                                        Count = CUInt(Val(2))
                                        If Count < 1 Or Count > 64 Then Throw New ArgumentException("E1")
                                        Select Case True
                                            Case CHData.Addr < PLC.C.Length
                                                For I As Integer = 0 To Count - 1
                                                    PLC.C(CHData.Addr + I).SV = CUInt(Val(3 + I))
                                                Next
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Else
                                        Throw New ArgumentException("E1")
                                End Select
                            Else
                                Throw New ArgumentException("E1")
                            End If
                        ' WS sets EV, the value that RD prints third, on a single T or C entry.
                        Case "WS"
                            If Val.Length = 3 Then
                                Select Case True
                                    Case Val(1).Contains("T")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Select Case True
                                            Case CHData.Addr < PLC.T.Length
                                                PLC.T(CHData.Addr).EV = CUInt(Val(2))
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("C")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Select Case True
                                            Case CHData.Addr < PLC.C.Length
                                                PLC.C(CHData.Addr).EV = CUInt(Val(2))
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Else
                                        Throw New ArgumentException("E1")
                                End Select
                            Else
                                Throw New ArgumentException("E1")
                            End If
                        ' WSS writes EV on 1 to 64 consecutive T or C entries. It uses the same
                        ' "at least 3 + count tokens" rule and value order as WRS.
                        Case "WSS"
                            If Val.Length >= 3 + CUInt(Val(2)) Then
                                Select Case True

                                    Case Val(1).Contains("T")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Dim Count As Integer
                                        Count = CUInt(Val(2))
                                        If Count < 1 Or Count > 64 Then Throw New ArgumentException("E1")
                                        Select Case True
                                            Case CHData.Addr < PLC.T.Length
                                                For I As Integer = 0 To Count - 1
                                                    PLC.T(CHData.Addr + I).EV = CUInt(Val(3 + I))
                                                Next
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Val(1).Contains("C")
                                        StrA = Val(1).Remove(0, 1)
                                        CHData.Addr = CUInt(StrA)
                                        Dim Count As Integer
                                        Count = CUInt(Val(2))
                                        If Count < 1 Or Count > 64 Then Throw New ArgumentException("E1")
                                        Select Case True
                                            Case CHData.Addr < PLC.C.Length
                                                For I As Integer = 0 To Count - 1
                                                    PLC.C(CHData.Addr + I).EV = CUInt(Val(3 + I))
                                                Next
                                                Write_Data("OK" & vbCrLf)
                                            Case Else
                                                Throw New ArgumentException("E0")
                                        End Select
                                    Case Else
                                        Throw New ArgumentException("E1")
                                End Select
                            Else
                                Throw New ArgumentException("E1")
                            End If
                    End Select
                Else
                    ' Reached when the line is a single word that matched no fixed command.
                    Throw New ArgumentException("E1")
                End If

        End Select

    End Sub
 
    ''' <summary>
    ''' ReplySocket is non-Nothing only while ExecuteTCP runs. Write_Data checks it to decide
    ''' whether a reply goes to that client or to the serial port.
    ''' </summary>
    Private ReplySocket As Socket
    ''' <summary>
    ''' All client threads lock on ExecuteLock around ExecuteTCP. This keeps ReplySocket and Ack_Str
    ''' tied to one TCP command at a time.
    ''' </summary>
    Private ReadOnly ExecuteLock As New Object
    ''' <summary>
    ''' Runs a TCP client's line through ExecuteRC232, with the replies sent to that client's
    ''' socket instead of the serial port.
    ''' </summary>
    Private Sub ExecuteTCP(ByVal Socket As Socket, ByVal Ack_Str1 As String)
        SyncLock ExecuteLock
            Try
                ReplySocket = Socket
                Ack_Str = Ack_Str1.TrimEnd(vbCr, vbLf) & vbCr
                ExecuteRC232()
            Finally
                ' The Finally clears ReplySocket even when ExecuteRC232 throws, so later serial
                ' replies do not go to this client. The exception still propagates to Receive,
                ' which sends the E code to the socket.
                ReplySocket = Nothing
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' For TCP, the CRLF is trimmed because Write_Data1 appends its own. For serial, both port
    ''' buffers are discarded before writing, so input that arrived but has not yet been read is
    ''' dropped. With no socket and a closed port, the reply goes nowhere.
    ''' </summary>
    Private Sub Write_Data(CommandStr As String)
        If ReplySocket IsNot Nothing Then
            Write_Data1(CommandStr.TrimEnd(vbCr, vbLf), ReplySocket)
        ElseIf Me.IsOpen Then
            Me.DiscardInBuffer() '清空接收数据缓冲区
            Me.DiscardOutBuffer() '清空发送数据缓冲区
            AddMsg("WriteRC232:" & CommandStr)
            Me.Write(CommandStr)
        End If
    End Sub



    ''' <summary>
    ''' Creates the listener on IPAdd and port (8501 unless changed), clears StopLis, and starts
    ''' StartListen on a named background loop thread. The method returns immediately.
    ''' </summary>
    Public Sub LoadListen()
        sckLis = New TcpListener(IPAdd, port)
        StopLis = False
        LisThread = New Thread(AddressOf StartListen)

        '侦听进程
        LisThread.Name = "侦听进程"
        LisThread.Start()
    End Sub

    ''' <summary>
    ''' This is the accept loop. Each pass fetches the host's addresses. If none shares IPAdd's
    ''' address family, CloseListen runs, which sets StopLis and ends the loop. Otherwise, if the
    ''' network is up, it finds the first free UnitArray slot, blocks in AcceptSocket, stores the
    ''' socket and queues Receive with that slot index. Any exception while StopLis is False is
    ''' logged, followed by a one-second pause and RestartListen, which starts a new thread while
    ''' this one finishes.
    ''' </summary>
    Private Sub StartListen()
        Try
            sckLis.Start()
            AddMsg("TCP/IP侦听器已启动.")

            Do
                Dim IpS() As IPAddress
                IpS = Dns.GetHostAddresses(Environment.MachineName)
                For I As Integer = 0 To IpS.Length
                    If I = IpS.Length Then
                        CloseListen()
                        Exit For
                    Else
                        If IPAdd.AddressFamily = IpS(I).AddressFamily Then

                            Dim System_Flags As Integer = 0
                            If IsNetworkAlive(System_Flags) Then
                                ' 0 to 99 covers all MaxUnitThread slots of UnitArray.
                                For IndexOfUnitArray As Integer = 0 To 99
                                    If IsNothing(UnitArray(IndexOfUnitArray)) Then
                                        Dim sck As Socket
                                        ' AcceptSocket blocks until a client connects. When
                                        ' CloseListen stops the listener, this call throws, and
                                        ' with StopLis already True the Catch takes the
                                        ' CloseListen path instead of restarting.
                                        sck = sckLis.AcceptSocket
                                        AddMsg(IndexOfUnitArray & "号Socket已建立连接")
                                        ' Socket operations on this client give up after 3
                                        ' seconds.
                                        sck.ReceiveTimeout = 3000
                                        sck.SendTimeout = 3000
                                        UnitArray(IndexOfUnitArray) = sck
                                        ' The slot index is boxed as the WaitCallback state, and
                                        ' Receive unboxes it with CInt. The Function's Boolean
                                        ' result is discarded when it runs as a WaitCallback.
                                        ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf Receive), IndexOfUnitArray)
                                        sck = Nothing
                                        ' After one accept, the slot scan is left so the outer Do
                                        ' starts a fresh pass and rechecks addresses and the
                                        ' network.
                                        GoTo SkipLoop
                                    Else
                                        ' Every occupied slot passed costs 100 ms. With all 100
                                        ' slots busy, one pass takes about 10 seconds before the
                                        ' scan repeats.
                                        Thread.Sleep(MaxUnitThread)
                                    End If
                                Next
SkipLoop:

                            Else
                                Thread.Sleep(MaxUnitThread)
                            End If
                            ' Once a matching address family has been seen, the address loop ends
                            ' and the outer Do starts its next pass.
                            Exit For
                        End If
                    End If
                Next

            Loop Until StopLis
        Catch ex As Exception
            If StopLis = False Then
                AddMsg("[侦听线程出错]" & ex.Message)
                Thread.Sleep(1000) '隔一秒再重启, 不空转
                RestartListen()
            Else
                CloseListen()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs once per connected client on a thread-pool thread. It reads whatever is available,
    ''' turns the bytes into characters one by one, and passes a chunk to ExecuteTCP when it holds
    ''' more than one character and a CR. It ends when the socket disconnects, StopLis is set or the
    ''' peer closes. It then closes the socket and frees the slot for StartListen. The result is
    ''' True if any data was read.
    ''' </summary>
    Private Function Receive(ByVal objIndex As Object) As Boolean
        Dim Index As Integer = CInt(objIndex)
        Dim sckStream As New NetworkStream(UnitArray(CInt(objIndex)))
        Dim ackReceive As Boolean = False
        Dim Ack_Byte() As Byte, Ack_Str1 As String '每个连接各自的接收缓冲区
        Try
            Do While UnitArray(Index).Connected And StopLis = False

                If sckStream.DataAvailable Then
                    Try
                        ' The buffer is sized to Available at this moment. Bytes arriving later
                        ' are read on the next pass of the loop.
                        ReDim Ack_Byte(UnitArray(Index).Available - 1)
                        UnitArray(Index).Receive(Ack_Byte)
                        Ack_Str1 = ""
                        For I As Integer = 0 To Ack_Byte.Length - 1
                            Ack_Str1 &= Chr(Ack_Byte(I))
                        Next
                        ' Each chunk is handled on its own: one with no CR is discarded rather
                        ' than carried over, unlike the serial path. Before handing off, the last
                        ' character is cut, so "RD DM5" plus CR and LF arrives as "RD DM5" plus
                        ' CR.
                        If Ack_Str1.Length > 1 And Ack_Str1.Contains(vbCr) Then
                            Ack_Str1 = Ack_Str1.Substring(0, Ack_Str1.Length - 1)
                            ExecuteTCP(UnitArray(Index), Ack_Str1)
                        End If
                    Catch ex As Exception
                        Select Case ex.Message
                            Case "E0", "E1", "E2", "E4", "E5", "E6"
                                ' Protocol error codes are sent as the bare code. Write_Data1 adds
                                ' the CRLF, and anything else is only logged.
                                Write_Data1(ex.Message, UnitArray(Index))
                            Case Else
                                AddMsg(ex.ToString)
                        End Select
                    End Try

                    ' Set for any received chunk, whether or not it formed a command.
                    ackReceive = True
                Else
                    ' Readable with nothing to read: the client has closed the connection.
                    If UnitArray(Index).Poll(0, SelectMode.SelectRead) AndAlso UnitArray(Index).Available = 0 Then Exit Do
                    ' A 1 ms sleep keeps the idle polling loop from spinning a CPU core.
                    Thread.Sleep(1)
                End If

            Loop

            sckStream.Dispose()

            AddMsg(objIndex & "号Socket连接断开")

        Catch ex As Exception
            AddMsg(ex.Message)
        End Try
        ' The socket is closed and the slot reset to Nothing outside the Try, so StartListen can
        ' reuse this index after a normal or a failed exit.
        UnitArray(Index).Close()
        UnitArray(Index) = Nothing

        Return ackReceive
    End Function

    '重新启动侦听连接
    Private Sub RestartListen()
        AddMsg("[关闭侦听网络连接]")

        If Not IsNothing(sckLis) Then
            sckLis.Stop()
            sckLis = Nothing
        End If

        AddMsg("商户侦听线程已关闭.将重新启动 ...")

        sckLis = New TcpListener(IPAdd, port)

        LisThread = New Thread(AddressOf StartListen)
        '侦听进程
        LisThread.Name = "侦听进程"
        LisThread.Start()
    End Sub

    '终止侦听并关闭侦听,退出时使用.
    Public Sub CloseListen()
        StopLis = True
        If Not IsNothing(sckLis) Then
            sckLis.Stop()
            sckLis = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Every log line from both transports goes through AddMsg, so History is the single place to
    ''' read the traffic and errors.
    ''' </summary>
    Private Shared Sub AddMsg(ByVal Str As String)
        History.Add(Str)
    End Sub

    ''' <summary>
    ''' Appends CRLF, encodes the reply as UTF-8 and sends it synchronously. The send is bounded by
    ''' the 3-second SendTimeout set when the socket was accepted, and a failed send throws to the
    ''' caller.
    ''' </summary>
    Private Shared Sub Write_Data1(ByVal CommandStr As String, ByRef Socket As System.Net.Sockets.Socket)
        AddMsg("WriteTCP:" & CommandStr)

        Dim sndBuf As Byte()
        sndBuf = System.Text.Encoding.UTF8.GetBytes(CommandStr & vbCrLf)
        Socket.Send(sndBuf)
    End Sub


    ''' <summary>
    ''' Left-pads Source with zeros to DecimalPlaces characters; the loop runs DecimalPlaces -
    ''' Source.Length times. For example, ("42", 5) gives "00042". A Source already at least that
    ''' long is returned unchanged.
    ''' </summary>
    Private Shared Function Format(ByVal Source As String, ByVal DecimalPlaces As Integer) As String
        If Source.Length >= DecimalPlaces Then Return Source
        Dim NewString As String = Source
        For i As Integer = DecimalPlaces - 1 To Source.Length Step -1
            NewString = "0" & NewString
        Next
        Return NewString
    End Function
    ''' <summary>
    ''' ExecuteRC232 writes each received command line, including its CR, here at index S. Inside
    ''' Write_Data, the parameter of the same name hides this field.
    ''' </summary>
    Public CommandStr(MaxUnitThread - 1) As String 


End Class
