' Stand-in for the WMX3 motion engine API (assembly WMX3ApiCLR), written from this project's
' callers; it is not the vendor's code. EtherCAT master: the slaves are those of the engine's
' WMX3_SLAVES setting (none by default); each answers object &HF040 (its count of extension
' modules at subindex 0, the module ID of slot n at subindex n, 0 past the last).
Namespace WMX3ApiCLR.EcApiCLR

    Public Class EcSlaveAxisInfo
        Public Axis As Integer
    End Class

    Public Class EcSlaveInfo
        Public Id As Integer
        Public VendorId As Integer
        Public ProductCode As Integer
        Public InputAddr As Integer
        Public InputSize As Integer
        Public OutputAddr As Integer
        Public OutputSize As Integer
        Public NumOfAxes As Integer
        ''' <summary>One entry per axis slot; Nothing where the slave has no axis.</summary>
        Public AxisInfo As EcSlaveAxisInfo() = New EcSlaveAxisInfo(7) {}
    End Class

    Public Class EcMasterInfo
        Public Slaves As EcSlaveInfo() = New EcSlaveInfo() {}
    End Class

    Public Class Ecat
        Private ReadOnly Api As WMX3Api

        Public Sub New(api As WMX3Api)
            Me.Api = api
        End Sub

        Public Shared Function ErrorToString(errCode As Integer) As String
            Return Sim.ErrorText(errCode)
        End Function

        Public Function GetMasterInfo(ByRef info As EcMasterInfo) As Integer
            SyncLock Sim.Lock
                Dim e = Sim.CheckDevice(Api)
                If e <> 0 Then Return e
                If info Is Nothing Then info = New EcMasterInfo
                info.Slaves = Sim.Slaves.Select(Function(s, i) New EcSlaveInfo With {.Id = i, .ProductCode = s.ProductCode,
                    .InputAddr = s.InputAddr, .InputSize = s.InSize, .OutputAddr = s.OutputAddr, .OutputSize = s.OutSize}).ToArray()
                Return 0
            End SyncLock
        End Function

        ''' <summary>Object &amp;HF040 of a slave, as a 4-byte little-endian value.</summary>
        Public Function SdoUpload(slaveId As Integer, index As Integer, subindex As Integer, data As Byte(),
                                  ByRef actualSize As UInteger, ByRef lastDataAvailable As UInteger) As Integer
            actualSize = 0 : lastDataAvailable = 0
            SyncLock Sim.Lock
                Dim e = Sim.CheckDevice(Api)
                If e <> 0 Then Return e
                If slaveId < 0 OrElse slaveId >= Sim.Slaves.Count Then Return ErrorCode.SlaveNotFound
                If index <> &HF040 OrElse subindex < 0 OrElse data Is Nothing OrElse data.Length < 4 Then Return ErrorCode.InvalidArgument
                Dim m = Sim.Slaves(slaveId).Modules
                Dim value = If(subindex = 0, m.Length, If(subindex <= m.Length, m(subindex - 1), 0))
                BitConverter.GetBytes(value).CopyTo(data, 0)
                actualSize = 4
                Return 0
            End SyncLock
        End Function
    End Class

End Namespace
