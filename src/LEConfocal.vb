''' <summary>
''' Wraps one confocal controller. Init must run first, because the constructor needs DeviceCnt &gt;
''' 0 and Num picks this controller's serial number from the list Init loads.
''' </summary>
Public Class LEConfocal
    Inherits LightEConfocal.LEConfocalDLL
    ''' <summary>
    ''' 控制器类型
    ''' </summary>
    Public Enum DeviceType
        USB1代
        以太网
        USB2代
    End Enum

    ''' <summary>
    ''' 控制器触发模式
    ''' </summary>
    Public Enum TriggerModeType
        无效 = -1
        ''' <summary>
        ''' 表示连续获取模式
        ''' </summary>
        表示连续获取模式 = 0
        ''' <summary>
        ''' 表示硬件触发
        ''' </summary>
        表示硬件触发 = 2
    End Enum

    ''' <summary>
    ''' 控制器触发源
    ''' </summary>
    Public Enum TriggerSourceType
        无效 = -1
        上升沿触发 = 0
        下升沿触发 = 1
        高电平触发 = 2
        低电平触发 = 3
    End Enum

    ''' <summary>
    ''' 无特殊返回值时，最通用的操作成功或失败
    ''' </summary>
    Public Enum ReturnValue
        ''' <summary>
        ''' 成功
        ''' </summary>
        主动停止采集任务成功 = 2
        ''' <summary>
        ''' 成功
        ''' </summary>
        设置成功 = 1

        ''' <summary>
        ''' 返回0，等待接收指令
        ''' </summary>
        控制器已完成上一次采集任务或无采集任务_等待开启采集任务指 = 0

        ''' <summary>
        ''' 失败，控制器正在采集数据中，操作失败
        ''' </summary>
        指定控制器正在采集数据中_操作失败 = -1
        ''' <summary>
        ''' 失败，未找到指定序列号控制器
        ''' </summary>
        未找到指定序列号控制器 = -2
        ''' <summary>
        ''' 失败，打开控制器异常，请先断电重启控制器，然后重启软件
        ''' </summary>
        打开控制器异常_请先断电重启控制器_然后重启软件 = -3
        ''' <summary>
        ''' 失败，指定序列号控制器类型非法，非本公司设备
        ''' </summary>
        指定序列号控制器类型非法_非本公司设备 = -4
        ''' <summary>
        ''' 失败，指定控制器已打开
        ''' </summary>
        指定控制器已打开 = -5
        ''' <summary>
        ''' 失败，当前已打开控制器达到最大数量，无法再打开新控制器
        ''' </summary>
        当前已打开控制器达到最大数量_无法再打开新控制器 = -6
        ''' <summary>
        ''' 失败，控制器未打开，无法获取数据
        ''' </summary>
        控制器未打开_无法获取数据 = -7
        ''' <summary>
        ''' 失败，控制器打开超时，请先断电重启控制器，然后重启软件
        ''' </summary>
        控制器打开超时_请先断电重启控制器_然后重启软件 = -8
        ''' <summary>
        ''' 失败，控制器打开正常，开始采集数据异常
        ''' </summary>
        控制器打开正常_开始采集数据异常 = -9
        ''' <summary>
        ''' 失败，未成功初始化传感器DLL
        ''' </summary>
        未成功初始化传感器DLL = -10
        ''' <summary>
        ''' 失败，设置参数或获取参数失败，需断电重启控制器
        ''' </summary>
        设置参数或获取参数失败_需断电重启控制器 = -11
        ''' <summary>
        ''' 失败，给定参数非法
        ''' </summary>
        给定参数非法 = -12
        ''' <summary>
        ''' 失败，计算dark条件失败
        ''' </summary>
        计算dark条件失败 = -13
        ''' <summary>
        ''' 失败，指定通道不存在或未启用
        ''' </summary>
        指定通道不存在或未启用 = -14
        ''' <summary>
        ''' 失败，控制器关闭超时，请断电重启控制器
        ''' </summary>
        控制器关闭超时_请断电重启控制器 = -15
        ''' <summary>
        ''' 失败，指定功能不支持
        ''' </summary>
        指定功能不支持 = -16
        ''' <summary>
        ''' 失败，光谱中心位置异常，dark失败
        ''' </summary>
        光谱中心位置异常dark失败 = -17
        ''' <summary>
        ''' 失败，dark时参数设置失败
        ''' </summary>
        dark时参数设置失败 = -18
        ''' <summary>
        ''' 失败，用于厚度校准的2个波峰强度太弱，校准失败，请调节样品的位置或适当的加强增益曝光，以达到能进行厚度校准的调节
        ''' </summary>
        用于厚度校准的2个波峰强度太弱_校准失败_请调节样品的位置或适当的加强增益曝光_以达到能进行厚度校准的调节 = -19
        ''' <summary>
        ''' 失败，控制器未进行Dark_无法获取比例
        ''' </summary>
        控制器未进行Dark_无法获取比例 = -20
        ''' <summary>
        ''' 失败，执行强制获得已采集帧数据指令失败
        ''' </summary>
        执行强制获得已采集帧数据指令失败 = -21
        ''' <summary>
        ''' 失败，查询到已采集帧数还未达到指定数量
        ''' </summary>
        查询到已采集帧数还未达到指定数量 = -22
        ''' <summary>
        ''' 失败，控制器设置_获取参数超时，请重试
        ''' </summary>
        控制器设置_获取参数超时_请重试 = -23
        ''' <summary>
        ''' 失败，数据采集超时
        ''' </summary>
        数据采集超时 = -24
        ''' <summary>
        ''' 失败，dark操作被强行停止
        ''' </summary>
        dark操作被强行停止 = -25
        ''' <summary>
        ''' 失败，主动停止采集任务超时，请重试
        ''' </summary>
        主动停止采集任务超时_请重试 = -26

        ''' <summary>
        ''' 失败，DLL已完成初始化无法再修改控制器类型，请先进行反初始化DLL再修改
        ''' </summary>
        DLL已完成初始化无法再修改控制器类型_请先进行反初始化DLL再修改 = -27
        ''' <summary>
        ''' 失败，设置触发信号源失败 <br/> 请断电重启控制器
        ''' </summary>
        设置触发信号源失败_请断电重启控制器 = -28
        ''' <summary>
        ''' 失败，未找到匹配的加密狗
        ''' </summary>
        未找到匹配的加密狗 = -29

        ''' <summary>
        ''' 失败，USB一代控制器初始化失败，请检查是否已安装USB一代最新版驱动
        ''' </summary>
        USB一代控制器初始化失败_请检查是否已安装USB一代最新版驱动 = -30

        ''' <summary>
        ''' 失败，以太网控制器初始化失败，请检查是否已安装以太网版本驱动
        ''' </summary>
        以太网控制器初始化失败_请检查是否已安装以太网版本驱动 = -31

        ''' <summary>
        ''' 失败，USB二代控制器初始化失败，请检查是否已安装USB二代最新版驱动
        ''' </summary>
        USB二代控制器初始化失败_请检查是否已安装USB二代最新版驱动 = -32

        ''' <summary>
        ''' 失败，控制器采集原始数据异常，请断电重启控制器
        ''' </summary>
        控制器采集原始数据异常_请断电重启控制器 = -33

        ''' <summary>
        ''' 失败，控制器采集数据内存释放出现异常，请断电重启控制器
        ''' </summary>
        控制器采集数据内存释放出现异常_请断电重启控制器 = -34

        ''' <summary>
        ''' 失败，加密狗关闭异常，请关闭软件后拔插加密狗，然后重启软件
        ''' </summary>
        加密狗关闭异常_请关闭软件后拔插加密狗_然后重启软件 = -35


        ''' <summary>
        ''' 失败，给定设备句柄无效
        ''' </summary>
        给定设备句柄无效 = -36

        ''' <summary>
        ''' 文件类型不匹配
        ''' </summary>
        文件类型不匹配 = -100
        ''' <summary>
        ''' 失败，在指定文件中未找到与指定序列号控制器及通道匹配的数据
        ''' </summary>
        在指定文件中未找到与指定序列号控制器及通道匹配的数据 = -101
        ''' <summary>
        ''' 失败，文件访问失败，请检查该文件是否被占用
        ''' </summary>
        文件访问失败_请检查该文件是否被占用 = -102
        ''' <summary>
        ''' 失败，给定路径文件不存在
        ''' </summary>
        给定路径文件不存在 = -103
        ''' <summary>
        ''' 失败，加载文件发现异常，请重启软件
        ''' </summary>
        加载文件发现异常_请重启软件 = -104
        ''' <summary>
        ''' 失败，向文件写入内容失败
        ''' </summary>
        向文件写入内容失败 = -105
        ''' <summary>
        ''' 失败，无有效控制器配置数据可保存
        ''' </summary>
        无有效控制器配置数据可保存 = -106
        ''' <summary>
        ''' 失败，Dark参数组数量异常请重新Dark
        ''' </summary>
        Dark参数组数量异常请重新Dark = -107

        ''' <summary>
        ''' 失败，从文件载入Dark数据失败，请执行Dark操作
        ''' </summary>
        从文件载入Dark数据失败_请执行Dark操作 = -108

        ''' <summary>
        ''' 失败，当前参数无匹配Dark数据，请确保增益为0或2的倍数
        ''' </summary>
        当前参数无匹配Dark数据_请确保增益为0或2的倍数 = -109

        ''' <summary>
        ''' 失败，获取材质数量失败
        ''' </summary>
        获取材质数量失败 = -110

        ''' <summary>
        ''' 失败，获取材质库名称列表失败
        ''' </summary>
        获取材质库名称列表失败 = -111

        ''' <summary>
        ''' 失败，无匹配的材质校准数据
        ''' </summary>
        无匹配的材质校准数据 = -112

        ''' <summary>
        ''' 失败，文件材质库数量超出限制，目前最多500种
        ''' </summary>
        给定文件材质库数量超出限制_最多500种 = -113

        ''' <summary>
        ''' 失败，文件路径长度超过最大限制，目前最大限制长度为512个字符
        ''' </summary>
        文件路径长度超过最大限制_目前最大限制长度为512个字符 = -114
        ''' <summary>
        ''' 失败，保存修改后的 <see cref="LEConfocalDLLConfig"/> 控制器配置前，未成功载入通道有效参数，无法保存，如需保存需至少成功载入一次控制器配置 <see cref="LEConfocalDLL.LE_LoadDeviceConfigureFromFile"/>
        ''' </summary>
        保存修改后的控制器参数前_未成功载入通道有效参数_无法保存_如需保存需至少成功载入一次控制器参数 = -115
        ''' <summary>
        ''' 失败，未载入控制器出厂校准数据，无法进行二次位移校准数据计算或保存
        ''' </summary>
        未载入控制器出厂校准数据_无法进行二次位移校准数据计算或保存 = -116
        ''' <summary>
        ''' 失败，给定二次校准数组非法，请检查给定数据有效性
        ''' </summary>
        给定二次校准数组非法_请检查给定数据有效性 = -117
        ''' <summary>
        ''' 失败，保存位移二次校准数据失败，请确认hwc文件未被其他程序占用
        ''' </summary>
        保存位移二次校准数据失败_请确认hwc文件未被其他程序占用 = -118
        ''' <summary>
        ''' 失败，二次校准结果值与出厂校准数据偏离超过最大比例，二次校准值无效 请给予稳定厚度的样品后重新进行二次校准 <br/> <see cref="LEConfocalDLL.LE_DoubleCalibrateByStd"/>
        ''' </summary>
        二次校准结果值与出厂校准数据偏离超过最大比例_二次校准值无效 = -119
        ''' <summary>
        ''' 失败，二次校准数据不存在，无法选择使用
        ''' </summary>
        二次校准数据不存在_无法选择使用 = -120
        ''' <summary>
        ''' 失败，Dark数据存档失败，请检查控制器配置文件是否被删除
        ''' </summary>
        Dark数据存档失败_请检查控制器配置文件是否被删除 = -121

        ''' <summary>
        ''' 失败，指定地址参数不存在
        ''' </summary>
        指定地址参数不存在 = -200
    End Enum


    Private m_hDevice As Int32
    Public Property SpecHandle As Int32
        Get
            Return m_hDevice
        End Get
        Private Set(value As Int32)
            m_hDevice = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the serial numbers of all controllers, 32 chars each, back to back in index order.
    ''' </summary>
    Private Shared mAryChar() As Char
    Private Shared mDeviceCnt As Integer = 0

    Public ReadOnly Property OpenState As Boolean
        Get
            ' A zero handle is read as not open.
            Return m_hDevice <> 0
        End Get
    End Property

    Private ReadOnly MyNum As Integer
    ''' <summary>
    ''' 相对于第一个控制器
    ''' </summary>
    Public ReadOnly Property Num As Integer
        Get
            Return MyNum
        End Get
    End Property

    ''' <summary>
    ''' 本控制器的序列号
    ''' </summary>
    Public ReadOnly Property SN As Char()
        Get
            ' Copies this controller's 32-char slot. For Num = 2 that is mAryChar(64) to
            ' mAryChar(95).
            Dim AryChar(31) As Char
            For I = 0 To AryChar.Length - 1
                AryChar(I) = mAryChar(I + Num * 32)
            Next
            Return AryChar
        End Get
    End Property

    ''' <summary>
    ''' 控制器个数
    ''' </summary>
    Public Shared ReadOnly Property DeviceCnt As Integer
        Get
            Return mDeviceCnt
        End Get
    End Property

    Private iChannels As Int32
    ''' <summary>
    ''' 控制器通道数
    ''' </summary>
    Public ReadOnly Property Channels As Int32
        Get
            Return iChannels
        End Get
    End Property

    Public ReadOnly Property TriggerMode As TriggerModeType
        Get
            Dim Value As TriggerModeType
            Dim rst As Integer
            ' Reads without taking Busy_sl, so methods can call it before they take the lock. Any
            ' result other than 1 maps to 无效.
            rst = LE_GetTriggerMode(Value, m_hDevice)
            If rst = 1 Then
                Return Value
            Else
                Return TriggerModeType.无效
            End If
        End Get
    End Property
    Public ReadOnly Property TriggerSource As TriggerSourceType
        Get
            Dim Value As TriggerSourceType
            Dim rst As Integer
            rst = LE_GetTriggerSource(Value, m_hDevice)
            If rst = 1 Then
                Return Value
            Else
                Return TriggerSourceType.无效
            End If
        End Get
    End Property
    ''' <summary>
    ''' 可以用于记录本控制器是相对于第一个控制器
    ''' </summary>
    ''' <param name="Num"></param>
    Public Sub New(Num As Integer)
        ' Num must lie in 0 to DeviceCnt - 1, which also keeps SN inside mAryChar.
        If DeviceCnt = 0 Then Throw New ArgumentException("LightEConfocal.DeviceCnt必须>0")
        If Num < 0 Then Throw New ArgumentException("Num必须>=0")
        If Num >= DeviceCnt Then Throw New ArgumentException("Num必须小于LightEConfocal.DeviceCnt")
        MyNum = Num
    End Sub


    ''' <summary>
    ''' 选择控制器生产类型，初始化，读取以前的所有的控制器序列号
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function Init(dcType As DeviceType) As Boolean
        Try
            ' The device type is set before LE_InitDLL, since the ReturnValue list shows the type
            ' cannot be changed after init. The serial buffer is then sized to 32 chars per
            ' counted controller. A count of 0 gives an empty array.
            LE_SelectDeviceType(dcType)
            LE_InitDLL()
            mDeviceCnt = LE_GetSpecCount()

            ReDim mAryChar(mDeviceCnt * 32 - 1)
            Return LE_GetSpecSN(mAryChar, mDeviceCnt)
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' 反初始化，即清除所有已打开的控制器序列号
    ''' </summary>
    Public Shared Function UnInit() As Boolean
        Try
            Dim isUnInited As Boolean
            isUnInited = LE_UnInitDLL()
            If isUnInited Then
                mAryChar.Initialize()
            End If
            Return isUnInited
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 打开 
    ''' </summary>
    ''' <param name="ParamfilePath">传感器文件,类型为 *.hwcp</param>
    ''' <param name="lwfilePath">校准数据文件,类型为 *.lwc</param>
    ''' <param name="Channel">要获取的通道数</param>
    ''' <returns>True表示成功</returns>
    Public Function Open(ParamfilePath As String, lwfilePath As String, Optional Channel As Int32 = 1) As Boolean
        Dim locked As Boolean = False
        Try
            ' locked turns True only once the lock is held, so Finally releases only a lock this
            ' call took. Open, Close, the setters and the capture methods all take Busy_sl, so
            ' their SDK calls on one instance run one at a time.
            Busy_sl.Enter(locked)
            If mDeviceCnt > 0 Then
                If LE_Open(SN, m_hDevice) = 1 Then
                    ' The same file path feeds both the device configuration and the channel
                    ' configuration.
                    Dim sbpath As New System.Text.StringBuilder(ParamfilePath)
                    ' Each load and the enable must succeed (1), or Open gives False.
                    Dim Loaded As Boolean = LE_LoadDeviceConfigureFromFile(sbpath, m_hDevice) = 1
                    iChannels = LE_GetChannels(m_hDevice)
                    Dim channelArg As Int32 = Channel
                    ' The channel is clamped to 1..iChannels with the upper bound applied first,
                    ' so a report of 0 channels still yields 1. Channel 5 on a 2-channel
                    ' controller becomes 2.
                    If channelArg > iChannels Then channelArg = iChannels
                    If channelArg < 1 Then channelArg = 1
                    Loaded = LE_EnableChannel(m_hDevice, channelArg, True) = 1 And Loaded
                    Loaded = LE_LoadChannelConfigureFromFile(sbpath, m_hDevice, channelArg, Nothing, Nothing) = 1 And Loaded

                    Dim sbLwfile As New System.Text.StringBuilder(lwfilePath)
                    Loaded = LE_LoadLWCalibrationData(sbLwfile, m_hDevice, channelArg, Nothing, Nothing) = 1 And Loaded
                    Return Loaded
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            If locked Then
                Busy_sl.Exit()
            End If
        End Try
    End Function

    ''' <summary>
    ''' 关闭控制器
    ''' </summary>
    ''' <returns></returns>
    Public Function Close() As Boolean
        Dim locked As Boolean = False
        Try
            Busy_sl.Enter(locked)
            If LE_Close(m_hDevice) = 0 Then Return False
            ' A zero handle makes OpenState read as closed.
            m_hDevice = 0
            Return True
        Catch ex As Exception
            Return False
        Finally
            If locked Then
                Busy_sl.Exit()
            End If
        End Try
    End Function

    ''' <summary>
    ''' 设置触发模式
    ''' </summary>
    ''' <param name="TriggerMode"></param>
    ''' <returns>是否成功设置</returns>
    Public Function SetTriggerMode(TriggerMode As TriggerModeType) As Boolean
        Dim locked As Boolean = False
        Try
            Busy_sl.Enter(locked)
            Dim rst As Integer = LE_SetTriggerMode(TriggerMode, m_hDevice)
            If rst = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            If locked Then
                Busy_sl.Exit()
            End If
        End Try
    End Function

    ''' <summary>
    ''' 设置触发信号源
    ''' </summary>
    ''' <param name="SourceMode"></param>
    ''' <returns>是否成功设置</returns>
    Public Function SetTriggerSource(SourceMode As TriggerSourceType) As Boolean
        Dim locked As Boolean = False
        Try
            Busy_sl.Enter(locked)
            Dim rst As Integer = LE_SetTriggerSource(SourceMode, m_hDevice)
            If rst = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            If locked Then
                Busy_sl.Exit()
            End If
        End Try
    End Function
    ''' <summary>
    ''' 获取平均采集次数内的平均值
    ''' </summary>
    ''' <param name="AverageCount">平均次数</param>
    ''' <param name="Value">结果，单位为um，失败时为0</param>
    ''' <param name="Channel">采集的通道，默认为1</param>
    ''' <returns></returns>
    Public Function GetValue(AverageCount As Integer, ByRef Value As Double, Optional Channel As Int32 = 1) As Boolean
        Dim locked As Boolean = False
        Dim AverageCountArg, channelArg As Int32
        Try
            ' The mode is checked and switched before Busy_sl is taken, because SetTriggerMode
            ' takes Busy_sl itself and SpinLock is not reentrant. A failed switch is not reported
            ' here.
            If TriggerMode <> TriggerModeType.表示连续获取模式 Then
                SetTriggerMode(TriggerModeType.表示连续获取模式)
            End If

            Busy_sl.Enter(locked)
            If OpenState Then
                AverageCountArg = AverageCount
                If AverageCountArg < 1 Then AverageCountArg = 1
                channelArg = Channel
                If channelArg > iChannels Then channelArg = iChannels
                If channelArg < 1 Then channelArg = 1

                ' mRstData only grows, starting from 1000 entries, and the SDK fills it with the
                ' samples.
                If mRstData.Length < AverageCount Then
                    ReDim mRstData(AverageCount - 1)
                End If
                LE_StartGetValues(mRstData, AverageCountArg, m_hDevice, channelArg)
                Dim GatherCount As Integer = 0
                ' Waits in 1 ms steps until the controller reports at least AverageCountArg
                ' captured points on the capturing channel. Only an exception ends the wait earlier.
                While GatherCount < AverageCountArg
                    Threading.Thread.Sleep(1)
                    LE_GetCapturedPoints(GatherCount, m_hDevice, channelArg)
                End While

                Dim sum As Double = 0
                For I = 0 To AverageCountArg - 1
                    sum += mRstData(I)
                Next
                sum /= AverageCountArg

                ' The mean is divided by 1000 and shifted by OffsetValue. Samples 12000 and 12010
                ' give 12.005 + OffsetValue.
                Value = sum / 1000 + OffsetValue
                Return True
            Else
                Value = 0
                Return False
            End If
        Catch ex As Exception
            Value = 0
            Return False
        Finally
            If locked Then
                Busy_sl.Exit()
            End If
        End Try
    End Function
    ''' <summary>
    ''' 获取值
    ''' </summary>
    ''' <param name="Value">值</param>
    ''' <param name="Count">个数</param>
    ''' <param name="startIndex">开始索引</param>
    ''' <returns></returns>
    Public Function GetValue(ByRef Value() As Double, Optional Count As Int32 = 0, Optional startIndex As Integer = 0) As Boolean
        ' Reads points already captured after StartGather without starting a new capture. Count is
        ' used only when Count + startIndex fits inside the captured count. For example, with 50
        ' captured, Count 20 and startIndex 10, it returns the 20 values mRstData(10) to
        ' mRstData(29). Otherwise (Count 0, or Count 45 with startIndex 10) it returns the captured
        ' points from startIndex on, mRstData(10) to mRstData(49).
        Dim locked As Boolean = False
        Try
            Busy_sl.Enter(locked)
            If OpenState Then
                Dim GatherCount As Integer = 0
                LE_GetCapturedPoints(GatherCount, m_hDevice, 1)
                If Count > 0 AndAlso (Count + startIndex) <= GatherCount Then
                    GatherCount = Count
                Else
                    GatherCount = Math.Max(GatherCount - startIndex, 0)
                End If
                ReDim Value(GatherCount - 1)
                For i = 0 To GatherCount - 1
                    Value(i) = mRstData(i + startIndex) / 1000 + OffsetValue
                Next
                Return True
            Else
                ' On failure the caller gets an empty array rather than Nothing.
                ReDim Value(-1)
                Return False
            End If
        Catch ex As Exception
            ReDim Value(-1)
            Return False
        Finally
            If locked Then
                Busy_sl.Exit()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Starts a capture into mRstData using its full length, which is at least Count. Read progress
    ''' with GetGatherCount and read the values with the array overload of GetValue.
    ''' </summary>
    Public Function StartGather(ByRef Count As Integer, Optional Channel As Int32 = 1) As Boolean
        Dim locked As Boolean = False
        Dim channelArg As Int32
        Try
            Busy_sl.Enter(locked)
            channelArg = Channel
            If channelArg > iChannels Then channelArg = iChannels
            If channelArg < 1 Then channelArg = 1
            If mRstData.Length < Count Then
                ReDim mRstData(Count - 1)
            End If
            If LE_StartGetValues(mRstData, mRstData.Length, m_hDevice, channelArg) = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            If locked Then
                Busy_sl.Exit()
            End If
        End Try
    End Function
    Public Function StopGather(Optional Channel As Int32 = 1) As Boolean
        Dim locked As Boolean = False
        Dim channelArg As Int32
        Try
            Busy_sl.Enter(locked)
            channelArg = Channel
            If channelArg > iChannels Then channelArg = iChannels
            If channelArg < 1 Then channelArg = 1
            If LE_StopGetPoints(m_hDevice, channelArg) = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            If locked Then
                Busy_sl.Exit()
            End If
        End Try
    End Function
    Public Function GetGatherCount(ByRef Count As Integer) As Boolean
        Dim locked As Boolean = False
        Try
            Busy_sl.Enter(locked)
            If LE_GetCapturedPoints(Count, m_hDevice, 1) = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            If locked Then
                Busy_sl.Exit()
            End If
        End Try
    End Function

    ''' <summary>
    ''' This is the capture target handed to the SDK, and it is public so callers can read raw
    ''' samples. OffsetValue is added to every converted reading.
    ''' </summary>
    Public mRstData(999) As Double
    Public OffsetValue As Double = 0


    ''' <summary>
    ''' SpinLock is a structure, so it is kept as a plain, non-ReadOnly field. That way Enter and
    ''' Exit act on this field instead of on a copy.
    ''' </summary>
    Private Busy_sl As Threading.SpinLock
End Class
