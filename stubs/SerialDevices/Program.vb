' Stand-in program for the machine's serial devices: starts the device stand-ins named on the command
' line, each on its 127.0.0.1 port, e.g.
'   mono SerialDevices.exe rs485=5001 st03d=5002 st06d=5003 modbus=5004 he200m=5005 lk3000=5006 efd=5007 valve=5008
' and runs until killed. Point a COM port at one with PLCAP_COMn=127.0.0.1:port.
' rs485: DTC controllers and ST03D modules at addresses 1..8; st03d, he200m: one device at
' address 1; st06d, modbus: slaves 1..8 (ST06D unit i of config.ini is slave i + 1).
Namespace SerialDevices

Module Program
    Sub Main(Args As String())
        Dim Started As New List(Of DeviceServer)
        For Each a In Args
            Dim kv = a.Split("="c)
            Dim Port As Integer
            If kv.Length <> 2 OrElse Not Integer.TryParse(kv(1), Port) Then
                Console.Error.WriteLine("usage: SerialDevices.exe kind=port ... (kinds: rs485 st03d st06d modbus he200m lk3000 efd valve)")
                Environment.Exit(2)
            End If
            Dim d As DeviceServer
            Select Case kv(0).ToLowerInvariant()
                Case "rs485"
                    Dim l As New Rs485Line(Port)
                    For i As Byte = 1 To 8
                        l.Dtc(i) = New ModbusUnit
                        l.Dtc(i).Registers(&H1000) = 250
                        l.Scales(i) = New St03dModule
                    Next
                    d = l
                Case "st03d"
                    Dim l As New Rs485Line(Port)
                    l.Scales(1) = New St03dModule
                    d = l
                Case "he200m"
                    Dim s As New ModbusRtuSlave(Port)
                    s.Units(1) = New ModbusUnit
                    d = s
                Case "modbus", "st06d"
                    Dim s As New ModbusRtuSlave(Port)
                    For i As Byte = 1 To 8
                        s.Units(i) = New ModbusUnit
                    Next
                    d = s
                Case "lk3000"
                    d = New Lk3000Sensor(Port)
                Case "efd"
                    d = New EfdController(Port)
                Case "valve"
                    d = New ProportionalValveDevice(Port)
                Case Else
                    Console.Error.WriteLine("unknown device kind: " & kv(0))
                    Environment.Exit(2)
                    Return
            End Select
            Started.Add(d)
            Console.WriteLine(kv(0) & " on " & d.Endpoint)
        Next
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module

End Namespace
