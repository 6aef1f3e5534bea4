' Talks to a controller over one TCP connection using a line-based text protocol. Each public KV_
' method first takes a shared busy guard. It then builds one command line such as "RD DM00100.U",
' discards any stale incoming bytes, writes the line with CRLF, and waits for a single reply line
' through Tcp_ack. Tcp_Client must succeed before any command can work: it pings ServerIP,
' connects on port, and swaps in the new client, stream and writer under the same guard. Each
' command is tried LetCount + 1 times. The public ALM flag ends False after an accepted reply and
' True after a timeout, unaccepted reply, lost link or exception.
Imports System.IO
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.Threading

''' <summary>
''' Holds one TcpClient together with its NetworkStream, StreamWriter and StreamReader. Every
''' command method writes and reads through these same fields, so only one exchange may run at a
''' time, which the Busy field enforces.
''' </summary>
Public Class TCP_ToolPort
    Implements IDisposable
    ''' <summary>
    ''' Becomes True on the first Dispose call, so later calls skip the cleanup block.
    ''' </summary>
    Private disposedValue As Boolean

    ''' <summary>
    ''' Releases the reader, writer and stream only when disposing is True. Each is checked for
    ''' Nothing first, because the writer and stream exist only after Tcp_Client succeeds and the
    ''' reader only after Tcp_ack has read a reply.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If SR IsNot Nothing Then
                    SR.Dispose()
                End If
                If SW IsNot Nothing Then
                    SW.Dispose()
                End If
                If netStream IsNot Nothing Then
                    netStream.Dispose()
                End If
            End If
        End If
        ' This is set outside the If, so a call with disposing False also marks the object as
        ' disposed, and a later Dispose(True) then releases nothing.
        Me.disposedValue = True
    End Sub


    ''' <summary>
    ''' Public entry point; runs the cleanup above with disposing True.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。将清理代码放入上面的 Dispose(disposing As Boolean) 中。
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Busy guard: 0 when free, 1 while a method owns the connection. Interlocked.Exchange writes 1
    ''' and returns the previous value, so a caller keeps looping until it gets 0 back, meaning it
    ''' was the one that took the guard. Every holder writes 0 back in a Finally.
    ''' </summary>
    Dim Busy As Integer
    ''' <summary>
    ''' Alarm flag for the most recent exchange: False after an accepted reply, True after a
    ''' timeout, unaccepted reply, missing or lost connection, or exception. An element number
    ''' rejected by a range check returns False without touching this flag, so it keeps its earlier
    ''' value.
    ''' </summary>
    Public ALM As Boolean

    ''' <summary>
    ''' Extra attempts per command: the loops run From 0 To LetCount, so the default 1 gives two
    ''' sends, 0 gives one, and a negative value sends nothing and reports failure with ALM True.
    ''' </summary>
    Public LetCount As Integer = 1
    ''' <summary>
    ''' Replaced by Tcp_ack each time a reply arrives; Dispose releases whichever reader is held
    ''' here at that moment.
    ''' </summary>
    Dim SR As StreamReader
    ''' <summary>
    ''' Built by Tcp_Client on the current stream with NewLine set to CRLF, so every WriteLine ends
    ''' the command with CR LF.
    ''' </summary>
    Dim SW As StreamWriter
    ''' <summary>
    ''' Taken from tcpClient in Tcp_Client; both DropLateReply and Tcp_ack poll its DataAvailable.
    ''' </summary>
    Dim netStream As NetworkStream
    ''' <summary>
    ''' Stays Nothing until the first successful Tcp_Client; command methods touching it before then
    ''' throw inside their Try and report failure.
    ''' </summary>
    Dim tcpClient As TcpClient
    ''' <summary>
    ''' [TCP_ToolPort] IP in config.ini, 192.168.0.10 when it is not set.
    ''' </summary>
    Public ServerIP As String = GetINI("TCP_ToolPort", "IP", "192.168.0.10", PLC.ConfigPath)
    ''' <summary>
    ''' TCP port read only when Tcp_Client connects, so a change takes effect on the next Tcp_Client
    ''' call.
    ''' </summary>
    Public port As Integer = 8501
    ''' <summary>
    ''' Shared by every instance, not per connection. It sets how many 1 ms polls Tcp_ack makes: 100
    ''' gives 101 polls after a 5 ms start delay, so a silent device is given up on after roughly
    ''' 106 ms or more.
    ''' </summary>
    Public Shared Property ReturnDelay As Integer = 100   '返回等待时间
    ''' <summary>
    ''' Returns True once a new connection is in place. A failed ping returns False, and so do a
    ''' refused connection or any other exception. In each of these cases the previous client,
    ''' stream and writer remain in the fields untouched, because the swap happens only after the
    ''' new client exists.
    ''' </summary>
    Public Function Tcp_Client() As Boolean
        Dim PC As New Ping
        Dim Rep As PingReply
        Try
            ' The ping runs first, so a host that does not answer ping is reported as unreachable
            ' without trying the TCP port.
            Rep = PC.Send(ServerIP)
            If Rep.Status = IPStatus.Success Then
                ' The TcpClient constructor connects at once. This happens before the guard is
                ' taken, so a slow connect does not hold up commands running on the old
                ' connection.
                Dim NewClient As New TcpClient(ServerIP, port)
                ' The old client is closed and the new one put in while holding the busy guard.
                Do While Interlocked.Exchange(Busy, 1) <> 0
                    Threading.Thread.Sleep(1)
                Loop
                Try
                    ' The previous client, if any, is closed before the fields are pointed at the
                    ' new one, while no command can be between its write and its read.
                    If Not IsNothing(tcpClient) Then tcpClient.Close()
                    tcpClient = NewClient
                    netStream = tcpClient.GetStream()
                    ' A new writer is made for the new stream; no reader is made here because
                    ' Tcp_ack creates one per reply.
                    SW = New StreamWriter(netStream) With {.NewLine = vbCrLf}
                Finally
                    ' Releasing in Finally keeps the guard from staying at 1 if GetStream or the
                    ' writer constructor throws; any such exception still reaches the outer Catch
                    ' and returns False.
                    Interlocked.Exchange(Busy, 0)
                End Try
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Exceptions from Ping.Send or the TcpClient constructor end up here, so callers only
            ' see True or False.
            Return False
        Finally
            ' The Ping object is released on every path, including the early returns above.
            PC.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Closes the client, also after a drop that the socket has already noticed.
    ''' </summary>
    Public Sub Close()
        If Not IsNothing(tcpClient) Then
            If tcpClient.Connected Then
                ' When still connected, the underlying Socket is closed explicitly before the
                ' TcpClient itself.
                tcpClient.Client.Close()
                tcpClient.Close()
            Else
                tcpClient.Close()
            End If
        End If
    End Sub
    ''' <summary>
    ''' False before any successful Tcp_Client. Otherwise it passes on TcpClient.Connected, which
    ''' reflects the socket state as of its last send or receive rather than probing the link.
    ''' </summary>
    Public Function Connected() As Boolean
        If IsNothing(tcpClient) Then
            Return False
        Else
            Return tcpClient.Connected
        End If
    End Function
    ''' <summary>
    ''' Drops a late reply to an earlier attempt that is still waiting, so it is not taken as the
    ''' answer to the command about to be sent.
    ''' </summary>
    Private Sub DropLateReply()
        ' Must run while holding Busy with netStream already set. A single Read takes at most
        ' ReceiveBufferSize bytes into a throw-away buffer, and only when DataAvailable says bytes
        ' are waiting.
        If netStream.DataAvailable Then netStream.Read(New Byte(tcpClient.ReceiveBufferSize - 1) {}, 0, tcpClient.ReceiveBufferSize)
    End Sub
    ''' <summary>
    ''' Waits for one reply line and hands it back through ack. The result is True only for a
    ''' non-empty line. An empty line, end of stream, a dropped link, the poll budget running out,
    ''' or any exception all give False, and the calling command then moves to its next attempt.
    ''' </summary>
    Private Function Tcp_ack(ByRef ack As String) As Boolean
        Dim ReturnDelayTick As Integer '返回等待时间
        Try
            ' Short pause so that a quick reply may already be waiting at the first poll.
            Threading.Thread.Sleep(5)
            ' ReturnDelay + 1 polls; each poll without data is followed by a 1 ms sleep, so the
            ' total wait grows by one poll per unit of ReturnDelay.
            For ReturnDelayTick = 0 To ReturnDelay
                If netStream.DataAvailable Then
                    ' A new StreamReader is wrapped around the stream for each reply. ReadLine
                    ' then blocks until CR, LF or CRLF ends the line, so once any byte has arrived
                    ' the rest of the line is waited for rather than polled.
                    SR = New StreamReader(netStream)
                    ack = SR.ReadLine()
                    ' ReadLine gives Nothing at end of stream, and VB compares Nothing as equal to
                    ' an empty string, so a closed stream also fails here.
                    If ack = "" Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    ' Stops early when the client already knows the link is gone, instead of
                    ' spending the whole poll budget.
                    If Not tcpClient.Connected Then
                        Return False
                    End If
                End If
                Threading.Thread.Sleep(1)
            Next
            ' Reached when every poll found no data, i.e. a timeout.
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////

    Public Function KV_M(ByRef data As String) As Boolean
        Dim SD As String
        Dim ack As String
        Dim LetTic As Integer = 0
        ack = ""
        '		///////////检测有无重复通讯////////////////
        '		若在使用则停止处理，不使用则设置使用标志,以免冲突////////////////
        Do While Interlocked.Exchange(Busy, 1) <> 0
            Threading.Thread.Sleep(1)
        Loop
        Try
            ' If Tcp_Client has never succeeded, tcpClient is Nothing and this throws; the Catch
            ' turns that into ALM True and False, and Finally still frees the guard.
            If tcpClient.Connected Then
                '		///////////发送报文////////////////
                For LetTic = 0 To LetCount
                    SD = "?M"
                    ' Clearing stale bytes first keeps a reply to an earlier timed-out attempt
                    ' from being read as the answer to this one.
                    DropLateReply()
                    SW.WriteLine(SD)
                    SW.Flush()
                    '		///////////接收应答////////////////
                    If Tcp_ack(ack) Then
                        ' Only "1" or "0" is accepted; for example "E1" passes neither test, falls
                        ' through, and the loop sends the command again.
                        If ack <> "0" Then
                            If ack = "1" Then
                                ALM = False
                                data = "运行"
                                Return True
                            End If
                        Else
                            ALM = False
                            data = "停止"
                            Return True
                        End If
                    End If
                Next LetTic
                ' Reached only after every attempt timed out or gave an unaccepted reply.
                ALM = True
                Return False
            Else
                ALM = True
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            '		若是退出僵死,则强制清除标志////////////////
            Interlocked.Exchange(Busy, 0)
        End Try
    End Function
    '	//////////////////////////////////////////////////////////////////////////////
    '		功 能：ERR
    '		入 口 参 数：无
    '		返 回 数：错误信息
    '				，，，，，，，，，，，,"00000;00001"
    '				，有错误时返回错误码，无错误时返回"00000"
    '	//////////////////////////////////////////////////////////////////////////////
    Public Function KV_ERR(ByRef data As String) As Boolean
        Dim SD As String
        Dim ack As String
        Dim LetTic As Integer = 0
        ack = ""
        '		///////////检测有无重复通讯////////////////
        '		若在使用则停止处理，不使用则设置使用标志,以免冲突////////////////
        Do While Interlocked.Exchange(Busy, 1) <> 0
            Threading.Thread.Sleep(1)
        Loop
        Try
            ' Same connection check as the other commands; a Nothing client throws into the Catch.
            If tcpClient.Connected Then
                '		///////////发送报文////////////////
                For LetTic = 0 To LetCount
                    SD = "?E"
                    DropLateReply()
                    SW.WriteLine(SD)
                    SW.Flush()
                    '		///////////接收应答////////////////
                    If Tcp_ack(ack) Then
                        ' No content check here, unlike KV_M: whatever the device answers is
                        ' passed on.
                        ALM = False
                        data = ack
                        Return True
                    End If
                Next LetTic
                ALM = True
                Return False
            Else
                ALM = True
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            '		若是退出僵死,则强制清除标志////////////////
            Interlocked.Exchange(Busy, 0)
        End Try
    End Function
    '	//////////////////////////////////////////////////////////////////////////////
    '		功 能：	运行/停止
    '		入 口 参 数：State----TRUE时MR0-0，FALSE时MR0-1
    '							传1个字节，MR0
    '		返 回 数："OK"对应将MR0-0/MR0-1置一，持续一个扫描周期，延时后
    '				对应将MR0-0/MR0-1复位
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    Public Function KV_RunState(ByVal State As Boolean) As Boolean
        Dim SD As String
        Dim ack As String
        Dim LetTic As Integer = 0
        ack = ""
        '		///////////检测有无重复通讯////////////////
        '		若在使用则停止处理，不使用则设置使用标志,以免冲突////////////////
        Do While Interlocked.Exchange(Busy, 1) <> 0
            Threading.Thread.Sleep(1)
        Loop
        Try
            If tcpClient.Connected Then
                '		///////////发送报文////////////////
                For LetTic = 0 To LetCount
                    ' In VB, CInt(True) is -1 and CInt(False) is 0, so Math.Abs makes them 1 and
                    ' 0: True sends "M1", False sends "M0".
                    SD = "M" & Math.Abs(CInt(State))
                    DropLateReply()
                    SW.WriteLine(SD)
                    SW.Flush()
                    '		///////////接收应答////////////////
                    If Tcp_ack(ack) Then
                        ' Comparison is exact and case-sensitive, so "ok" or "OK " would not
                        ' count.
                        If ack = "OK" Then
                            ALM = False
                            Return True
                        End If
                    End If
                Next LetTic
                ALM = True
                Return False
            Else
                ALM = True
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            '		若是退出僵死,则强制清除标志////////////////
            Interlocked.Exchange(Busy, 0)
        End Try
    End Function
    '	//////////////////////////////////////////////////////////////////////////////
    '		功 能：	发送时间给PLC
    '		入 口 参 数：当前时间
    '		返 回 数：
    '				，"OK"对应将DHA0(年)/DHA1(月,日),DHA2(时,分),DHA3(秒)置为BF中所示关系
    '				，否则"ERR"
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    Public Function KV_WRT() As Boolean
        Dim SD As String
        Dim ack As String
        Dim LetTic As Integer = 0
        ' The clock is read once before the loop, so a retry resends the same time rather than a
        ' newer one.
        Dim dt As DateTime = DateTime.Now
        ack = ""
        '		///////////检测有无重复通讯////////////////
        '		若在使用则停止处理，不使用则设置使用标志,以免冲突////////////////
        Do While Interlocked.Exchange(Busy, 1) <> 0
            Threading.Thread.Sleep(1)
        Loop
        Try
            If tcpClient.Connected Then
                '		///////////发送报文////////////////
                For LetTic = 0 To LetCount
                    ' Fields are separated by single spaces; 8 seconds is sent as "8". Year Mod 100
                    ' keeps only the last two digits of the year. DayOfWeek runs from 0 for Sunday
                    ' to 6 for Saturday.
                    SD = "WRT " & dt.Year Mod 100 & " " & dt.Month & " " & dt.Day & " " & dt.Hour & " " & dt.Minute & " " & dt.Second & " " & CInt(dt.DayOfWeek)
                    DropLateReply()
                    SW.WriteLine(SD)
                    SW.Flush()
                    '		///////////接收应答////////////////
                    If Tcp_ack(ack) Then
                        If ack = "OK" Then
                            ALM = False
                            Return True
                        End If
                    End If
                Next LetTic
                ALM = True
                Return False
            Else
                ALM = True
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            '		若是退出僵死,则强制清除标志////////////////
            Interlocked.Exchange(Busy, 0)
        End Try
    End Function
    '	//////////////////////////////////////////////////////////////////////////////
    '		功 能：	置元件ON/OFF
    '		入 口 参 数：Element     元件类型
    '						Num         元件号，X,Y,R用16进制输入，其余用10进制
    '		返 回 数：
    '				，"OK"对应将Element元件的Data0-Data15的值与对应Num开始的连续16个元件的ON/OFF状态相同
    '				，否则"ERR"
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    Public Function KV_ST(ByVal Element As ElementType, ByVal Num As Double) As Boolean
        Dim SD As String
        Dim ack As String
        Dim Address As String
        Dim LetTic As Integer = 0
        Dim CH As CHData
        ack = ""
        '		///////////检测有无重复通讯////////////////
        '		若在使用则停止处理，不使用则设置使用标志,以免冲突////////////////
        Do While Interlocked.Exchange(Busy, 1) <> 0
            Threading.Thread.Sleep(1)
        Loop
        Try
            ' The address is rebuilt inside the loop, giving the same text on every attempt.
            If tcpClient.Connected Then
                '		///////////发送报文////////////////
                For LetTic = 0 To LetCount
                    SD = "ST "
                    Select Case Element
                        Case ElementType.X
                            ' Rejects Num above the last index of PLC.WX plus 0.15. With 10
                            ' entries, 9.15 passes and 9.2 is rejected. This early Return skips
                            ' the ALM update but still frees Busy through Finally.
                            If Num > (PLC.WX.Length - 1) + 0.15 Then Return False
                            ' CH is a CHData value. Once Num is stored in Addr, its CH and No
                            ' members provide the two address parts used below.
                            CH.Addr = Num
                            Address = CH.No.ToString
                            ' Left-pads No to two digits. Length 1 runs the loop once ("5" becomes
                            ' "05"), length 0 runs it twice, and length 2 or more is kept as is.
                            If Address.Length < 2 Then
                                For i As Integer = Address.Length To 1
                                    Address = "0" & Address
                                Next
                            End If
                            ' For example, CH.CH of 12 and No of 5 give "1205", so the line sent
                            ' is "ST 1205".
                            Address = CH.CH.ToString & Address
                            SD = SD & Address
                        Case ElementType.Y
                            If Num > (PLC.WY.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = CH.No.ToString
                            If Address.Length < 2 Then
                                For i As Integer = Address.Length To 1
                                    Address = "0" & Address
                                Next
                            End If
                            Address = CH.CH.ToString & Address
                            SD = SD & Address
                        Case ElementType.R
                            If Num > (PLC.WR.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = CH.No.ToString
                            If Address.Length < 2 Then
                                For i As Integer = Address.Length To 1
                                    Address = "0" & Address
                                Next
                            End If
                            Address = CH.CH.ToString & Address
                            ' R adds "MR" in front; the same values give "ST MR1205".
                            SD = SD & "MR" & Address
                        Case ElementType.HR
                            If Num > (PLC.WHR.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = CH.No.ToString
                            If Address.Length < 2 Then
                                For i As Integer = Address.Length To 1
                                    Address = "0" & Address
                                Next
                            End If
                            Address = CH.CH.ToString & Address
                            SD = SD & "HR" & Address
                        Case ElementType.T
                            ' T and C use >= against the array length, so Num must stay below
                            ' PLC.T.Length; no 0.15 allowance applies here.
                            If Num >= PLC.T.Length Then Return False
                            ' Num.ToString adds no padding: 7 becomes "ST T7".
                            Address = Num.ToString
                            SD = SD & "T" & Address
                        Case ElementType.C
                            If Num >= PLC.C.Length Then Return False
                            Address = Num.ToString
                            SD = SD & "C" & Address
                        ' DT lands here, so ST cannot target DT elements.
                        Case Else
                            Return False
                    End Select
                    DropLateReply()
                    SW.WriteLine(SD)
                    SW.Flush()
                    '		///////////接收应答////////////////
                    If Tcp_ack(ack) Then
                        ' Any reply other than "OK" leads to the next attempt, until LetCount is
                        ' used up.
                        If ack = "OK" Then
                            ALM = False
                            Return True
                        End If
                    End If
                Next LetTic
                ALM = True
                Return False
            Else
                ALM = True
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            '		若是退出僵死,则强制清除标志////////////////
            Interlocked.Exchange(Busy, 0)
        End Try
    End Function
    '	//////////////////////////////////////////////////////////////////////////////
    '		功 能：置元件ON/OFF
    '		入 口 参 数：Element     元件类型
    '						Num         元件号，X,Y,R用16进制输入，其余用10进制
    '		返 回 数：
    '				，"OK"对应将Element元件的Data0-Data15的值与对应Num开始的连续16个元件的ON/OFF状态相反
    '				，否则"ERR"
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    Public Function KV_RS(ByVal Element As ElementType, ByVal Num As Double) As Boolean
        Dim SD As String
        Dim ack As String
        Dim Address As String
        Dim LetTic As Integer = 0
        Dim CH As CHData
        ack = ""
        '		///////////检测有无重复通讯////////////////
        '		若在使用则停止处理，不使用则设置使用标志,以免冲突////////////////
        Do While Interlocked.Exchange(Busy, 1) <> 0
            Threading.Thread.Sleep(1)
        Loop
        Try
            If tcpClient.Connected Then
                '		///////////发送报文////////////////
                For LetTic = 0 To LetCount
                    SD = "RS "
                    Select Case Element
                        Case ElementType.X
                            ' Same 0.15 allowance over the last PLC.WX index as in KV_ST.
                            If Num > (PLC.WX.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = CH.No.ToString
                            If Address.Length < 2 Then
                                For i As Integer = Address.Length To 1
                                    Address = "0" & Address
                                Next
                            End If
                            Address = CH.CH.ToString & Address
                            SD = SD & Address
                        Case ElementType.Y
                            If Num > (PLC.WY.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = CH.No.ToString
                            If Address.Length < 2 Then
                                For i As Integer = Address.Length To 1
                                    Address = "0" & Address
                                Next
                            End If
                            Address = CH.CH.ToString & Address
                            SD = SD & Address
                        Case ElementType.R
                            If Num > (PLC.WR.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = CH.No.ToString
                            If Address.Length < 2 Then
                                For i As Integer = Address.Length To 1
                                    Address = "0" & Address
                                Next
                            End If
                            Address = CH.CH.ToString & Address
                            SD = SD & "MR" & Address
                        Case ElementType.HR
                            If Num > (PLC.WHR.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = CH.No.ToString
                            If Address.Length < 2 Then
                                For i As Integer = Address.Length To 1
                                    Address = "0" & Address
                                Next
                            End If
                            Address = CH.CH.ToString & Address
                            SD = SD & "HR" & Address
                        Case ElementType.T
                            ' Num must be below PLC.T.Length.
                            If Num >= PLC.T.Length Then Return False
                            Address = Num.ToString
                            SD = SD & "T" & Address
                        Case ElementType.C
                            If Num >= PLC.C.Length Then Return False
                            Address = Num.ToString
                            SD = SD & "C" & Address
                        Case Else
                            ' DT and unknown values return False without sending and without
                            ' changing ALM.
                            Return False
                    End Select
                    DropLateReply()
                    SW.WriteLine(SD)
                    SW.Flush()
                    '		///////////接收应答////////////////
                    If Tcp_ack(ack) Then
                        If ack = "OK" Then
                            ALM = False
                            Return True
                        End If
                    End If
                Next LetTic
                ALM = True
                Return False
            Else
                ALM = True
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            '		若是退出僵死,则强制清除标志////////////////
            Interlocked.Exchange(Busy, 0)
        End Try
    End Function
    '	//////////////////////////////////////////////////////////////////////////////
    '		功 能：	连续置ON
    '		入 口 参 数：Element     元件类型
    '						Num         元件号，X,Y,R用16进制输入，其余用10进制
    '						Count       设置个数，1！16
    '		返 回 数：
    '				，"OK"对应将Element元件的Data0起始的Count个位元件置为ON
    '				，否则"ERR"
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    Public Function KV_STS(ByVal Element As ElementType, ByVal Num As Double, ByVal Count As UInt16) As Boolean
        Dim SD As String
        Dim ack As String
        Dim Address As String
        Dim LetTic As Integer = 0
        Dim CH As CHData
        ack = ""
        '		///////////检测有无重复通讯////////////////
        '		若在使用则停止处理，不使用则设置使用标志,以免冲突////////////////
        Do While Interlocked.Exchange(Busy, 1) <> 0
            Threading.Thread.Sleep(1)
        Loop
        Try
            If tcpClient.Connected Then
                '		///////////发送报文////////////////
                For LetTic = 0 To LetCount
                    SD = "STS "
                    Select Case Element
                        Case ElementType.X
                            If Num > (PLC.WX.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = CH.No.ToString
                            If Address.Length < 2 Then
                                For i As Integer = Address.Length To 1
                                    Address = "0" & Address
                                Next
                            End If
                            Address = CH.CH.ToString & Address
                            ' Count follows after one space in every branch; a Count of 0 is sent
                            ' as "0".
                            SD = SD & Address & " " & Count
                        Case ElementType.Y
                            If Num > (PLC.WY.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = CH.No.ToString
                            If Address.Length < 2 Then
                                For i As Integer = Address.Length To 1
                                    Address = "0" & Address
                                Next
                            End If
                            Address = CH.CH.ToString & Address
                            SD = SD & Address & " " & Count
                        Case ElementType.R
                            If Num > (PLC.WR.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = CH.No.ToString
                            If Address.Length < 2 Then
                                For i As Integer = Address.Length To 1
                                    Address = "0" & Address
                                Next
                            End If
                            Address = CH.CH.ToString & Address
                            SD = SD & "MR" & Address & " " & Count
                        Case ElementType.HR
                            If Num > (PLC.WHR.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = CH.No.ToString
                            If Address.Length < 2 Then
                                For i As Integer = Address.Length To 1
                                    Address = "0" & Address
                                Next
                            End If
                            Address = CH.CH.ToString & Address
                            SD = SD & "HR" & Address & " " & Count
                        Case ElementType.T
                            If Num >= PLC.T.Length Then Return False
                            Address = Num.ToString
                            ' For T, Num 7 with Count 3 gives "STS T7 3".
                            SD = SD & "T" & Address & " " & Count
                        Case ElementType.C
                            If Num >= PLC.C.Length Then Return False
                            Address = Num.ToString
                            SD = SD & "C" & Address & " " & Count
                        Case Else
                            ' DT is not accepted by this command.
                            Return False
                    End Select
                    DropLateReply()
                    SW.WriteLine(SD)
                    SW.Flush()
                    '		///////////接收应答////////////////
                    If Tcp_ack(ack) Then
                        If ack = "OK" Then
                            ALM = False
                            Return True
                        End If
                    End If
                Next LetTic
                ALM = True
                Return False
            Else
                ALM = True
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            '		若是退出僵死,则强制清除标志////////////////
            Interlocked.Exchange(Busy, 0)
        End Try
    End Function
    '	//////////////////////////////////////////////////////////////////////////////
    '		功 能：	连续置OFF
    '		入 口 参 数：Element     元件类型
    '						Num         元件号，X,Y,R用16进制输入，其余用10进制
    '						Count       设置个数，1！16
    '		返 回 数：
    '				，"OK"对应将Element元件的Data0起始的Count个位元件置为OFF
    '				，否则"ERR"
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    Public Function KV_RSS(ByVal Element As ElementType, ByVal Num As Double, ByVal Count As UInt16) As Boolean
        Dim SD As String
        Dim ack As String
        Dim Address As String
        Dim LetTic As Integer = 0
        Dim CH As CHData
        ack = ""
        '		///////////检测有无重复通讯////////////////
        '		若在使用则停止处理，不使用则设置使用标志,以免冲突////////////////
        Do While Interlocked.Exchange(Busy, 1) <> 0
            Threading.Thread.Sleep(1)
        Loop
        Try
            If tcpClient.Connected Then
                '		///////////发送报文////////////////
                For LetTic = 0 To LetCount
                    SD = "RSS "
                    Select Case Element
                        Case ElementType.X
                            If Num > (PLC.WX.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = CH.No.ToString
                            If Address.Length < 2 Then
                                For i As Integer = Address.Length To 1
                                    Address = "0" & Address
                                Next
                            End If
                            Address = CH.CH.ToString & Address
                            SD = SD & Address & " " & Count
                        Case ElementType.Y
                            If Num > (PLC.WY.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = CH.No.ToString
                            If Address.Length < 2 Then
                                For i As Integer = Address.Length To 1
                                    Address = "0" & Address
                                Next
                            End If
                            Address = CH.CH.ToString & Address
                            SD = SD & Address & " " & Count
                        Case ElementType.R
                            If Num > (PLC.WR.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = CH.No.ToString
                            If Address.Length < 2 Then
                                For i As Integer = Address.Length To 1
                                    Address = "0" & Address
                                Next
                            End If
                            Address = CH.CH.ToString & Address
                            SD = SD & "MR" & Address & " " & Count
                        Case ElementType.HR
                            If Num > (PLC.WHR.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = CH.No.ToString
                            If Address.Length < 2 Then
                                For i As Integer = Address.Length To 1
                                    Address = "0" & Address
                                Next
                            End If
                            Address = CH.CH.ToString & Address
                            ' HR uses the same CH-based text as in KV_ST, with "HR" before it.
                            SD = SD & "HR" & Address & " " & Count
                        Case ElementType.T
                            If Num >= PLC.T.Length Then Return False
                            Address = Num.ToString
                            SD = SD & "T" & Address & " " & Count
                        Case ElementType.C
                            If Num >= PLC.C.Length Then Return False
                            Address = Num.ToString
                            SD = SD & "C" & Address & " " & Count
                        Case Else
                            ' DT and unknown values return False without sending.
                            Return False
                    End Select
                    DropLateReply()
                    SW.WriteLine(SD)
                    SW.Flush()
                    '		///////////接收应答////////////////
                    If Tcp_ack(ack) Then
                        If ack = "OK" Then
                            ALM = False
                            Return True
                        End If
                    End If
                Next LetTic
                ALM = True
                Return False
            Else
                ALM = True
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            '		若是退出僵死,则强制清除标志////////////////
            Interlocked.Exchange(Busy, 0)
        End Try
    End Function
    '	//////////////////////////////////////////////////////////////////////////////
    '		功 能：	数据读取
    '		入 口 参 数：Element     元件类型
    '						Num         元件号，X,Y,R用16进制输入，其余用10进制
    '						Data        数据
    '		返 回 数：（返回16位0000-ffff对应对应数据）
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    Public Function KV_RD(ByVal Element As ElementType, ByVal Num As Double, ByRef Data As UInt32) As Boolean
        Dim SD As String
        Dim ack As String
        Dim Address As String
        Dim LetTic As Integer = 0
        Dim CH As CHData
        ack = ""
        '		///////////检测有无重复通讯////////////////
        '		若在使用则停止处理，不使用则设置使用标志,以免冲突////////////////
        Do While Interlocked.Exchange(Busy, 1) <> 0
            Threading.Thread.Sleep(1)
        Loop
        Try
            If tcpClient.Connected Then
                '		///////////发送报文////////////////
                For LetTic = 0 To LetCount
                    SD = "RD "
                    Select Case Element
                        Case ElementType.X
                            If Num > (PLC.WX.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            ' CH.CH * 100 + CH.No joins the two parts into one number, and the
                            ' format pads it to at least five digits. For example, 12 and 5 give
                            ' 1205, sent as "RD 01205".
                            Address = Strings.Format(CH.CH * 100 + CH.No, "#####00000")
                            SD = SD & Address
                        Case ElementType.Y
                            If Num > (PLC.WY.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = Strings.Format(CH.CH * 100 + CH.No, "#####00000")
                            SD = SD & Address
                        Case ElementType.R
                            If Num > (PLC.WR.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = Strings.Format(CH.CH * 100 + CH.No, "#####00000")
                            ' R gets "MR" before the padded number, for example "RD MR01205".
                            SD = SD & "MR" & Address
                        Case ElementType.HR
                            If Num > (PLC.WHR.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = Strings.Format(CH.CH * 100 + CH.No, "#####00000")
                            SD = SD & "HR" & Address
                        Case ElementType.T
                            If Num >= PLC.T.Length Then Return False
                            ' T and C use at least four digits: Num 7 becomes "RD T0007".
                            Address = Strings.Format(Num, "####0000")
                            SD = SD & "T" & Address
                        Case ElementType.C
                            If Num >= PLC.C.Length Then Return False
                            Address = Strings.Format(Num, "####0000")
                            SD = SD & "C" & Address
                        Case ElementType.DT
                            ' DT is bounded by PLC.DT.Length; Num 100 becomes "RD DM00100.U".
                            If Num >= PLC.DT.Length Then Return False
                            Address = Strings.Format(Num, "#####00000")
                            SD = SD & "DM" & Address & ".U"
                        Case Else
                            Return False
                    End Select
                    DropLateReply()
                    SW.WriteLine(SD)
                    SW.Flush()
                    '		///////////接收应答////////////////
                    If Tcp_ack(ack) Then
                        ALM = False
                        ' CUShort parses the reply: "00123" gives 123. A failed conversion jumps
                        ' to the Catch and skips any remaining attempts.
                        Data = CUShort(ack)
                        Return True
                    End If
                Next LetTic
                ALM = True
                Return False
            Else
                ALM = True
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            '		若是退出僵死,则强制清除标志////////////////
            Interlocked.Exchange(Busy, 0)
        End Try
    End Function
    '	//////////////////////////////////////////////////////////////////////////////
    '		功 能：	连续数据读取
    '		入 口 参 数：Element     元件类型
    '						Num         元件号，X,Y,R用16进制输入，其余用10进制
    '						Coun        设置个数，1！16
    '						Data        数据
    '		返 回 数：
    '				，数据之间空格分隔
    '				，"0102AB12 1000 0000 3344 4000 0000"
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    Public Function KV_RDS(ByVal Element As ElementType, ByVal Num As Double, ByVal Count As UInt16, ByRef Data() As UInt32) As Boolean
        Dim SD As String
        Dim ack As String
        Dim Address As String
        Dim LetTic As Integer = 0
        Dim CH As CHData
        ack = ""
        '		///////////检测有无重复通讯////////////////
        '		若在使用则停止处理，不使用则设置使用标志,以免冲突////////////////
        Do While Interlocked.Exchange(Busy, 1) <> 0
            Threading.Thread.Sleep(1)
        Loop
        Try
            If tcpClient.Connected Then
                '		///////////发送报文////////////////
                For LetTic = 0 To LetCount
                    SD = "RDS "
                    Select Case Element
                        Case ElementType.X
                            If Num > (PLC.WX.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = Strings.Format(CH.CH * 100 + CH.No, "#####00000")
                            SD = SD & Address & " " & Count
                        Case ElementType.Y
                            If Num > (PLC.WY.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = Strings.Format(CH.CH * 100 + CH.No, "#####00000")
                            SD = SD & Address & " " & Count
                        Case ElementType.R
                            If Num > (PLC.WR.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = Strings.Format(CH.CH * 100 + CH.No, "#####00000")
                            SD = SD & "MR" & Address & " " & Count
                        Case ElementType.HR
                            If Num > (PLC.WHR.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = Strings.Format(CH.CH * 100 + CH.No, "#####00000")
                            SD = SD & "HR" & Address & " " & Count
                        Case ElementType.T
                            If Num >= PLC.T.Length Then Return False
                            Address = Strings.Format(Num, "####0000")
                            SD = SD & "T" & Address & " " & Count
                        Case ElementType.C
                            If Num >= PLC.C.Length Then Return False
                            Address = Strings.Format(Num, "####0000")
                            SD = SD & "C" & Address & " " & Count
                        Case ElementType.DT
                            If Num >= PLC.DT.Length Then Return False
                            Address = Strings.Format((Num), "#####00000")
                            SD = SD & "DM" & Address & ".U " & Count
                        Case Else
                            Return False
                    End Select
                    DropLateReply()
                    SW.WriteLine(SD)
                    SW.Flush()
                    ' Data is reallocated to Count zeroed entries before every wait, so after a
                    ' timeout or a length mismatch the caller sees zeros. With Count 0 the array
                    ' is empty and no reply can match, because splitting a non-empty line gives at
                    ' least one element.
                    ReDim Data(Count - 1)
                    '		///////////接收应答////////////////
                    If Tcp_ack(ack) Then
                        ' Values are separated by single spaces. A reply whose number of words
                        ' differs from Count counts as a failed attempt.
                        Dim BF() As String = Split(ack, " ")
                        ' With Count 3, the reply "10 0 65535" gives {10, 0, 65535}, while "10 0"
                        ' fails the count and the command is sent again.
                        If BF.Length = Count Then
                            For i As Integer = 0 To BF.Length - 1
                                ' Each word must convert to 0 through 65535; otherwise the
                                ' exception ends the call with ALM True and Data only partly
                                ' filled.
                                Data(i) = CUShort(BF(i))
                            Next
                            ALM = False
                            Return True
                        End If
                    End If
                Next LetTic
                ALM = True
                Return False
            Else
                ALM = True
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            '		若是退出僵死,则强制清除标志////////////////
            Interlocked.Exchange(Busy, 0)
        End Try
    End Function
    '	//////////////////////////////////////////////////////////////////////////////
    '		功 能：	数据写入
    '		入 口 参 数：Element     元件类型；
    '						Num         元件号，X,Y,R用16进制输入，其余用10进制；
    '						WData       写入数据（16位）；
    '		返 回 数：返回OK if ACK the command, or return an ERROR信息
    '						，"OK"，"ERR"
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    '	//////////////////////////////////////////////////////////////////////////////
    Public Function KV_WR(ByVal Element As ElementType, ByVal Num As Double, ByVal WData As UInt32) As Boolean
        Dim SD As String
        Dim ack As String
        Dim Address As String
        Dim LetTic As Integer = 0
        Dim CH As CHData
        ack = ""
        '		///////////检测有无重复通讯////////////////
        '		若在使用则停止处理，不使用则设置使用标志,以免冲突////////////////
        Do While Interlocked.Exchange(Busy, 1) <> 0
            Threading.Thread.Sleep(1)
        Loop
        Try
            If tcpClient.Connected Then
                '		///////////发送报文////////////////
                For LetTic = 0 To LetCount
                    SD = "WR "
                    Select Case Element
                        Case ElementType.X
                            If Num > (PLC.WX.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = Strings.Format(CH.CH * 100 + CH.No, "#####00000")
                            SD = SD & Address & " " & WData
                        Case ElementType.Y
                            If Num > (PLC.WY.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = Strings.Format(CH.CH * 100 + CH.No, "#####00000")
                            SD = SD & Address & " " & WData
                        Case ElementType.R
                            If Num > (PLC.WR.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = Strings.Format(CH.CH * 100 + CH.No, "#####00000")
                            SD = SD & "MR" & Address & " " & WData
                        Case ElementType.HR
                            If Num > (PLC.WHR.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = Strings.Format(CH.CH * 100 + CH.No, "#####00000")
                            SD = SD & "HR" & Address & " " & WData
                        Case ElementType.T
                            If Num >= PLC.T.Length Then Return False
                            ' Num 7 with WData 20 gives "WR T0007 20".
                            Address = Strings.Format(Num, "####0000")
                            SD = SD & "T" & Address & " " & WData
                        Case ElementType.C
                            If Num >= PLC.C.Length Then Return False
                            Address = Strings.Format(Num, "####0000")
                            SD = SD & "C" & Address & " " & WData
                        Case ElementType.DT
                            If Num >= PLC.DT.Length Then Return False
                            Address = Strings.Format(Num, "#####00000")
                            ' DT adds ".U" between the padded number and the value.
                            SD = SD & "DM" & Address & ".U " & WData
                        Case Else
                            Return False
                    End Select
                    DropLateReply()
                    SW.WriteLine(SD)
                    SW.Flush()
                    '		///////////接收应答////////////////
                    If Tcp_ack(ack) Then
                        ' Any reply other than "OK", including an error text, counts as a failed
                        ' attempt.
                        If ack = "OK" Then
                            ALM = False
                            Return True
                        End If
                    End If
                Next LetTic
                ALM = True
                Return False
            Else
                ALM = True
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            '		若是退出僵死,则强制清除标志////////////////
            Interlocked.Exchange(Busy, 0)
        End Try
    End Function

    ''' <summary>
    ''' Writes WData to consecutive elements. After the address comes a count taken from
    ''' WData.Length, then each value, all separated by single spaces. For example, DT with Num 100
    ''' and {5, 6} gives "WRS DM00100.U 2 5 6". Success only on "OK".
    ''' </summary>
    Public Function KV_WRS(ByVal Element As ElementType, ByVal Num As Double, ByVal WData() As UInt32) As Boolean
        Dim SD As String
        Dim ack As String
        Dim Address As String
        Dim LetTic As Integer = 0
        Dim CH As CHData
        ack = ""
        '		///////////检测有无重复通讯////////////////
        '		若在使用则停止处理，不使用则设置使用标志,以免冲突////////////////
        Do While Interlocked.Exchange(Busy, 1) <> 0
            Threading.Thread.Sleep(1)
        Loop
        Try
            If tcpClient.Connected Then
                '		///////////发送报文////////////////
                For LetTic = 0 To LetCount
                    SD = "WRS "
                    Select Case Element
                        Case ElementType.X
                            If Num > (PLC.WX.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = Strings.Format(CH.CH * 100 + CH.No, "#####00000")
                            ' The count and the value list both come from WData, so they always
                            ' agree. An empty array sends a count of 0 and no values, and a
                            ' Nothing array throws into the Catch.
                            SD = SD & Address & " " & WData.Length.ToString
                        Case ElementType.Y
                            If Num > (PLC.WY.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = Strings.Format(CH.CH * 100 + CH.No, "#####00000")
                            SD = SD & Address & " " & WData.Length.ToString
                        Case ElementType.R
                            If Num > (PLC.WR.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = Strings.Format(CH.CH * 100 + CH.No, "#####00000")
                            SD = SD & "MR" & Address & " " & WData.Length.ToString
                        Case ElementType.HR
                            If Num > (PLC.WHR.Length - 1) + 0.15 Then Return False
                            CH.Addr = Num
                            Address = Strings.Format(CH.CH * 100 + CH.No, "#####00000")
                            SD = SD & "HR" & Address & " " & WData.Length.ToString
                        Case ElementType.T
                            If Num >= PLC.T.Length Then Return False
                            Address = Strings.Format(Num, "####0000")
                            SD = SD & "T" & Address & " " & WData.Length.ToString
                        Case ElementType.C
                            If Num >= PLC.C.Length Then Return False
                            Address = Strings.Format(Num, "####0000")
                            SD = SD & "C" & Address & " " & WData.Length.ToString
                        Case ElementType.DT
                            If Num >= PLC.DT.Length Then Return False
                            Address = Strings.Format((Num), "#####00000")
                            SD = SD & "DM" & Address & ".U " & WData.Length.ToString
                        Case Else
                            Return False
                    End Select
                    ' Values are added after the Select, so every element type uses the same list
                    ' encoding.
                    For i As Integer = 0 To WData.Length - 1
                        SD = SD & " " & WData(i)
                    Next
                    DropLateReply()
                    SW.WriteLine(SD)
                    SW.Flush()
                    '		///////////接收应答////////////////
                    If Tcp_ack(ack) Then
                        ' Only the exact reply "OK" counts; any other line leads to another send
                        ' of the whole list.
                        If ack = "OK" Then
                            ALM = False
                            Return True
                        End If
                    End If
                Next LetTic
                ALM = True
                Return False
            Else
                ALM = True
                Return False
            End If
        Catch ex As Exception
            ALM = True
            Return False
        Finally
            '		若是退出僵死,则强制清除标志////////////////
            Interlocked.Exchange(Busy, 0)
        End Try
    End Function

    ''' <summary>
    ''' Element kinds accepted by the KV_ methods. DT is handled only by KV_RD, KV_RDS, KV_WR and
    ''' KV_WRS, while ST, RS, STS and RSS reject it in Case Else. X, Y, R and HR are addressed
    ''' through CHData, and T, C and DT use Num directly.
    ''' </summary>
    Public Enum ElementType As Integer
        X = 0
        Y = 1
        R = 2
        HR = 3
        T = 4
        C = 5
        DT = 6
    End Enum
End Class
