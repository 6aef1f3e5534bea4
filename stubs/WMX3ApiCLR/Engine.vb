' Stand-in for the WMX3 motion engine API (assembly WMX3ApiCLR), written from this project's
' callers; it is not the vendor's code. This file holds the simulated engine that every WMX3Api
' instance of the process shares: axes, parameters, I/O images and path buffers. Motion is not
' stepped by a thread: positions are computed from the elapsed time whenever an API call looks.
' Settings (read when the engine starts): WMX3_AXES, the licensed axis count (default 8);
' WMX3_SLAVES, the EtherCAT slaves of the bus, none by default (see SimSlave.Parse).
Imports System.Diagnostics
Imports System.Reflection

Namespace WMX3ApiCLR

    Friend NotInheritable Class SimAxis
        Friend Pos As Double          ' command = feedback position (user units)
        Friend Offset As Double       ' Pos minus the machine position; homing looks for machine 0
        Friend Vel As Double
        Friend Target As Double
        Friend ServoOn As Boolean
        Friend HomeDone As Boolean
        Friend Move As SimMove        ' running CoreMotion motion, Nothing when idle
    End Class

    ''' <summary>
    ''' An EtherCAT slave of the simulated bus: its product code, the sizes of its input and output
    ''' process data, and the IDs of the extension modules in its slots (object &amp;HF040).
    ''' </summary>
    Friend NotInheritable Class SimSlave
        Friend ProductCode As Integer
        Friend InSize As Integer
        Friend OutSize As Integer
        Friend Modules As Integer()
        Friend InputAddr As Integer
        Friend OutputAddr As Integer

        ''' <summary>
        ''' Reads "code:inSize:outSize[:module,module...]" entries separated by ";" (numbers decimal
        ''' or 0x hex), e.g. "0x2047:16:16:55,18" for an EM-1100EL head with two modules. The slaves'
        ''' process data follow each other in the input and output images from address 0.
        ''' </summary>
        Friend Shared Function Parse(setting As String) As List(Of SimSlave)
            Dim list As New List(Of SimSlave)
            Dim inAddr, outAddr As Integer
            For Each entry In If(setting, "").Split(";"c).Select(Function(x) x.Trim()).Where(Function(x) x <> "")
                Dim f = entry.Split(":"c)
                Dim s As New SimSlave With {.ProductCode = Num(f(0)), .InSize = Num(f(1)), .OutSize = Num(f(2)),
                    .Modules = If(f.Length > 3, f(3).Split(","c).Where(Function(x) x.Trim() <> "").Select(AddressOf Num).ToArray(), New Integer() {}),
                    .InputAddr = inAddr, .OutputAddr = outAddr}
                inAddr += s.InSize : outAddr += s.OutSize
                list.Add(s)
            Next
            Return list
        End Function

        Private Shared Function Num(text As String) As Integer
            text = text.Trim()
            If text.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then Return Convert.ToInt32(text.Substring(2), 16)
            Return Integer.Parse(text)
        End Function
    End Class

    Friend NotInheritable Class Sim
        Friend Const MaxAxes As Integer = 128
        Friend Const IoSize As Integer = 8192
        Friend Shared ReadOnly Lock As New Object
        Private Shared ReadOnly Clock As Stopwatch = Stopwatch.StartNew()
        Friend Shared State As EngineState = EngineState.Idle
        Friend Shared OpenDevices As Integer
        Friend Shared StartedAt As Double
        Friend Shared LicensedAxes As Integer
        Friend Shared EStop As Boolean
        Friend Shared ReadOnly Axes(MaxAxes - 1) As SimAxis
        Friend Shared ReadOnly SysParam As New Config.SystemParam
        Friend Shared ReadOnly AxParam As New Config.AxisParam
        Friend Shared ReadOnly MotParam(MaxAxes - 1) As Config.MotionParam
        Friend Shared ReadOnly HomParam(MaxAxes - 1) As Config.HomeParam
        Friend Shared ReadOnly InImage(IoSize - 1) As Byte
        Friend Shared ReadOnly OutImage(IoSize - 1) As Byte
        Friend Shared ReadOnly UserMem(IoSize - 1) As Byte
        Friend Shared ReadOnly Paths As New Dictionary(Of Integer, SimPath)
        Friend Shared Slaves As New List(Of SimSlave)

        Shared Sub New()
            For i = 0 To MaxAxes - 1
                Axes(i) = New SimAxis
                MotParam(i) = New Config.MotionParam
                HomParam(i) = New Config.HomeParam
            Next
        End Sub

        Friend Shared ReadOnly Property Now As Double
            Get
                Return Clock.Elapsed.TotalSeconds
            End Get
        End Property

        ''' <summary>
        ''' The first open device starts the engine (Running) with its settings, its parameters at
        ''' their defaults, its axes at 0 with the servo off, and its outputs off.
        ''' </summary>
        Friend Shared Sub OpenDevice()
            If State <> EngineState.Running AndAlso State <> EngineState.Communicating Then
                Dim n As Integer
                If Not Integer.TryParse(Environment.GetEnvironmentVariable("WMX3_AXES"), n) Then n = 8
                LicensedAxes = Math.Max(0, Math.Min(MaxAxes, n))
                Slaves = SimSlave.Parse(Environment.GetEnvironmentVariable("WMX3_SLAVES"))
                CopyFields(New Config.SystemParam, SysParam)
                CopyFields(New Config.AxisParam, AxParam)
                For i = 0 To MaxAxes - 1
                    Axes(i) = New SimAxis
                    MotParam(i) = New Config.MotionParam
                    HomParam(i) = New Config.HomeParam
                Next
                Array.Clear(OutImage, 0, OutImage.Length)
                StartedAt = Now
                State = EngineState.Running
            End If
            OpenDevices += 1
        End Sub

        Friend Shared Sub CloseDevice()
            OpenDevices -= 1
            If OpenDevices <= 0 Then
                OpenDevices = 0
                Update()
                For i = 0 To MaxAxes - 1
                    StopAxis(i)
                Next
                For Each p In Paths.Values
                    p.Halt(Now)
                Next
                State = EngineState.Idle
            End If
        End Sub

        Friend Shared Function ErrorText(code As Integer) As String
            If [Enum].IsDefined(GetType(ErrorCode), code) Then Return CType(code, ErrorCode).ToString()
            Return "Unknown error " & code
        End Function

        Friend Shared Function CheckDevice(api As WMX3Api) As Integer
            If api Is Nothing OrElse Not api.DeviceOpen Then Return ErrorCode.DeviceNotCreated
            Return 0
        End Function

        Friend Shared Function CheckAxis(axis As Integer) As Integer
            If axis < 0 OrElse axis >= LicensedAxes Then Return ErrorCode.InvalidAxis
            Return 0
        End Function

        ''' <summary>The device and axis checks, then the axes brought up to now; the first error code.</summary>
        Friend Shared Function CheckAxisNow(api As WMX3Api, axis As Integer) As Integer
            Dim e = CheckDevice(api)
            If e = 0 Then e = CheckAxis(axis)
            If e = 0 Then Update()
            Return e
        End Function

        ''' <summary>Conditions for starting a motion on an axis.</summary>
        Friend Shared Function CheckReady(axis As Integer) As Integer
            Dim e = CheckAxis(axis)
            If e <> 0 Then Return e
            If State <> EngineState.Communicating Then Return ErrorCode.NotCommunicating
            If EStop Then Return ErrorCode.EmergencyStop
            If Not Axes(axis).ServoOn Then Return ErrorCode.ServoOff
            If PathOwner(axis) IsNot Nothing Then Return ErrorCode.AxisBusy
            Return 0
        End Function

        Friend Shared Function PathOwner(axis As Integer) As SimPath
            For Each p In Paths.Values
                If p.Owns(axis) Then Return p
            Next
            Return Nothing
        End Function

        Friend Shared Function Positions(axes As Integer()) As Double()
            Return axes.Select(Function(a) Sim.Axes(a).Pos).ToArray()
        End Function

        ''' <summary>Brings every motion and path up to the present time; call under Lock.</summary>
        Friend Shared Sub Update()
            Dim t = Now
            Dim seen As New HashSet(Of SimMove)
            For Each ax In Axes
                If ax.Move IsNot Nothing AndAlso seen.Add(ax.Move) Then Advance(ax.Move, t)
            Next
            For Each p In Paths.Values
                p.Advance(t)
            Next
            Dim ep = SysParam.EmergencyStopParam
            EStop = ep.EnableEStopSignal AndAlso
                (GetBit(InImage, ep.EStopSignalByteAddress, ep.EStopSignalBitAddress) Xor ep.InvertEStopSignalPolarity)
            If EStop Then
                For i = 0 To MaxAxes - 1
                    StopAxis(i)
                Next
                For Each p In Paths.Values
                    p.Halt(t)
                Next
            End If
        End Sub

        ''' <summary>Moves the axes of a motion to their positions at time t and ends it when done.</summary>
        Private Shared Sub Advance(m As SimMove, t As Double)
            Dim s = m.Progress(t)
            Dim p = m.Seg.PosAt(s)
            Dim v = m.AxisVelocities(s, t)
            Dim done = t >= m.EndTime
            For k = 0 To m.Seg.Axes.Length - 1
                Dim ax = Axes(m.Seg.Axes(k))
                If ax.Move IsNot m Then Continue For
                ax.Pos = p(k)
                ax.Vel = If(done, 0, v(k))
                If done Then ax.Move = Nothing
            Next
            If done AndAlso m.HomeAxis >= 0 Then
                Dim ax = Axes(m.HomeAxis)
                ax.Offset += m.HomePos - ax.Pos
                ax.Pos = m.HomePos
                ax.Target = m.HomePos
                ax.HomeDone = True
            End If
        End Sub

        ''' <summary>Stops the motion the axis takes part in, for all its axes, where they are now.</summary>
        Friend Shared Sub StopAxis(axis As Integer)
            Dim m = Axes(axis).Move
            If m Is Nothing Then Return
            For Each a In m.Seg.Axes
                If Axes(a).Move Is m Then
                    Axes(a).Move = Nothing
                    Axes(a).Vel = 0
                End If
            Next
        End Sub

        ''' <summary>Starts a motion after checking its axes; stops older motions of these axes.</summary>
        Friend Shared Function StartMove(seg As Segment, prof As Profile, kind As OperationState) As Integer
            For Each a In seg.Axes
                Dim e = CheckReady(a)
                If e <> 0 Then Return e
            Next
            Dim v = Math.Abs(prof.Velocity)
            If Not (v > 0) OrElse Double.IsInfinity(v) Then Return ErrorCode.InvalidVelocity
            For Each a In seg.Axes
                StopAxis(a)
            Next
            Dim m As New SimMove(seg, v, prof.Acc, prof.Dec, Now, kind)
            For k = 0 To seg.Axes.Length - 1
                Axes(seg.Axes(k)).Move = m
                Axes(seg.Axes(k)).Target = seg.P1(k)
            Next
            Return 0
        End Function

        Friend Shared Function GetBit(image As Byte(), byteAddr As Integer, bit As Integer) As Boolean
            If byteAddr < 0 OrElse byteAddr >= image.Length OrElse bit < 0 OrElse bit > 7 Then Return False
            Return (image(byteAddr) And (1 << bit)) <> 0
        End Function

        Friend Shared Function SetBit(image As Byte(), byteAddr As Integer, bit As Integer, value As Boolean) As Integer
            If byteAddr < 0 OrElse byteAddr >= image.Length OrElse bit < 0 OrElse bit > 7 Then Return ErrorCode.AddressOutOfRange
            If value Then
                image(byteAddr) = CByte(image(byteAddr) Or (1 << bit))
            Else
                image(byteAddr) = CByte(image(byteAddr) And Not (1 << bit))
            End If
            Return 0
        End Function

        ''' <summary>Copies the public fields of src into dst; arrays and class-type fields are copied deeply.</summary>
        Friend Shared Sub CopyFields(src As Object, dst As Object)
            For Each f In src.GetType().GetFields(BindingFlags.Public Or BindingFlags.Instance)
                f.SetValue(dst, CloneValue(f.GetValue(src)))
            Next
        End Sub

        Friend Shared Function CloneValue(v As Object) As Object
            If v Is Nothing OrElse TypeOf v Is String OrElse v.GetType().IsValueType Then Return v
            Dim arr = TryCast(v, Array)
            If arr IsNot Nothing Then
                Dim c = Array.CreateInstance(arr.GetType().GetElementType(), arr.Length)
                For i = 0 To arr.Length - 1
                    c.SetValue(CloneValue(arr.GetValue(i)), i)
                Next
                Return c
            End If
            Dim o = Activator.CreateInstance(v.GetType(), True)
            CopyFields(v, o)
            Return o
        End Function

        ''' <summary>Copies entry [index] of every array field of src into dst.</summary>
        Friend Shared Sub CopyEntry(src As Object, dst As Object, index As Integer)
            For Each f In src.GetType().GetFields(BindingFlags.Public Or BindingFlags.Instance)
                Dim a = TryCast(f.GetValue(src), Array), b = TryCast(f.GetValue(dst), Array)
                If a IsNot Nothing AndAlso b IsNot Nothing AndAlso index < a.Length AndAlso index < b.Length Then
                    b.SetValue(CloneValue(a.GetValue(index)), index)
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A path through the axes, by travelled length s: the first ArcDims axes follow a circular arc
    ''' (centre C, unit vectors U and W of its plane, radius R, signed sweep Phi), the rest move
    ''' linearly from P0 to P1. S0 is the length already done before a stop, so a resumed path goes on.
    ''' </summary>
    Friend NotInheritable Class Segment
        Friend Axes As Integer()
        Friend P0 As Double()
        Friend P1 As Double()
        Friend ArcDims As Integer
        Friend C(2), U(2), W(2) As Double
        Friend R, Phi As Double
        Friend Total As Double
        Friend S0 As Double

        Friend ReadOnly Property Length As Double
            Get
                Return Math.Max(0, Total - S0)
            End Get
        End Property

        Friend Function PosAt(s As Double) As Double()
            Dim f = If(Total > 0, (S0 + s) / Total, 1.0)
            If f >= 1 Then Return CType(P1.Clone(), Double())
            Dim p(Axes.Length - 1) As Double
            Dim th = Phi * f
            For k = 0 To Axes.Length - 1
                If k < ArcDims Then
                    p(k) = C(k) + R * (Math.Cos(th) * U(k) + Math.Sin(th) * W(k))
                Else
                    p(k) = P0(k) + (P1(k) - P0(k)) * f
                End If
            Next
            Return p
        End Function

        Friend Shared Function Linear(axes As Integer(), target As Double()) As Segment
            Dim s As New Segment With {.Axes = axes, .P0 = Sim.Positions(axes), .P1 = CType(target.Clone(), Double())}
            s.Total = Math.Sqrt(Enumerable.Range(0, axes.Length).Sum(Function(k) (s.P1(k) - s.P0(k)) ^ 2))
            Return s
        End Function

        ''' <summary>Arc in the plane of the first two axes around a centre, to the end point.</summary>
        Friend Shared Function CenterArc(axes As Integer(), center As Double(), endPos As Double(), clockwise As Boolean) As Segment
            Dim a = Sim.Positions(axes)
            Dim o = {center(0), center(1), 0.0}
            Dim d = {a(0) - o(0), a(1) - o(1), 0.0}
            Dim r = Math.Sqrt(Dot(d, d))
            If r < 0.000000001 Then Return Linear(axes, endPos)
            Dim u = Scale(d, 1 / r), w = {-u(1), u(0), 0.0}
            Dim e = {endPos(0) - o(0), endPos(1) - o(1), 0.0}
            Dim th = Math.Atan2(Dot(e, w), Dot(e, u))
            If clockwise Then
                If th > -0.000000000001 Then th -= 2 * Math.PI
            ElseIf th < 0.000000000001 Then
                th += 2 * Math.PI
            End If
            Return MakeArc(axes, 2, o, u, w, r, th, endPos)
        End Function

        ''' <summary>
        ''' Arc of sweepDegrees around a centre (counter-clockwise when positive) in the plane of the
        ''' first two axes; with a third axis (helix) that one moves linearly to zEnd.
        ''' </summary>
        Friend Shared Function Helix(axes As Integer(), center As Double(), sweepDegrees As Double, zEnd As Double) As Segment
            Dim a = Sim.Positions(axes)
            Dim o = {center(0), center(1), 0.0}
            Dim d = {a(0) - o(0), a(1) - o(1), 0.0}
            Dim r = Math.Sqrt(Dot(d, d))
            Dim tail = If(axes.Length > 2, {zEnd}, New Double() {})
            If r < 0.000000001 Then Return Linear(axes, {a(0), a(1)}.Concat(tail).ToArray())
            Dim u = Scale(d, 1 / r), w = {-u(1), u(0), 0.0}
            Dim phi = sweepDegrees * Math.PI / 180
            Dim ex = o(0) + r * (Math.Cos(phi) * u(0) + Math.Sin(phi) * w(0))
            Dim ey = o(1) + r * (Math.Cos(phi) * u(1) + Math.Sin(phi) * w(1))
            Return MakeArc(axes, 2, o, u, w, r, phi, {ex, ey}.Concat(tail).ToArray())
        End Function

        ''' <summary>Circle through the start, a through point and the end, in 2 or 3 dimensions.</summary>
        Friend Shared Function ThroughArc(axes As Integer(), dims As Integer, through As Double(), endPos As Double()) As Segment
            Dim p = Sim.Positions(axes)
            Dim a(2), b(2), c(2) As Double
            For k = 0 To dims - 1
                a(k) = p(k) : b(k) = through(k) : c(k) = endPos(k)
            Next
            Dim ab = Minus(b, a), ae = Minus(c, a)
            Dim n = Cross(ab, ae)
            Dim nn = Dot(n, n)
            If nn < 1.0E-18 Then Return Linear(axes, endPos)
            Dim o = Plus(a, Scale(Cross(Minus(Scale(ae, Dot(ab, ab)), Scale(ab, Dot(ae, ae))), n), 1 / (2 * nn)))
            Dim r = Math.Sqrt(Dot(Minus(a, o), Minus(a, o)))
            Dim u = Scale(Minus(a, o), 1 / r)
            Dim w = Cross(Scale(n, 1 / Math.Sqrt(nn)), u)
            Dim e = Minus(c, o)
            Dim th = Math.Atan2(Dot(e, w), Dot(e, u))
            If th < 0.000000000001 Then th += 2 * Math.PI
            Return MakeArc(axes, dims, o, u, w, r, th, endPos)
        End Function

        Private Shared Function MakeArc(axes As Integer(), dims As Integer, o As Double(), u As Double(), w As Double(), r As Double, phi As Double, endPos As Double()) As Segment
            Dim s As New Segment With {.Axes = axes, .P0 = Sim.Positions(axes), .P1 = CType(endPos.Clone(), Double()),
                .ArcDims = dims, .C = o, .U = u, .W = w, .R = r, .Phi = phi}
            Dim lin = Enumerable.Range(dims, axes.Length - dims).Sum(Function(k) (s.P1(k) - s.P0(k)) ^ 2)
            s.Total = Math.Sqrt((r * phi) ^ 2 + lin)
            Return s
        End Function

        Private Shared Function Dot(a As Double(), b As Double()) As Double
            Return a(0) * b(0) + a(1) * b(1) + a(2) * b(2)
        End Function
        Private Shared Function Cross(a As Double(), b As Double()) As Double()
            Return {a(1) * b(2) - a(2) * b(1), a(2) * b(0) - a(0) * b(2), a(0) * b(1) - a(1) * b(0)}
        End Function
        Private Shared Function Scale(a As Double(), f As Double) As Double()
            Return {a(0) * f, a(1) * f, a(2) * f}
        End Function
        Private Shared Function Plus(a As Double(), b As Double()) As Double()
            Return {a(0) + b(0), a(1) + b(1), a(2) + b(2)}
        End Function
        Private Shared Function Minus(a As Double(), b As Double()) As Double()
            Return {a(0) - b(0), a(1) - b(1), a(2) - b(2)}
        End Function
    End Class

    ''' <summary>
    ''' Timing of a segment started at T0: trapezoidal speed profile (acceleration A, deceleration D,
    ''' peak Vp); a zero or negative acceleration means an instant change of speed.
    ''' </summary>
    Friend NotInheritable Class SimMove
        Friend ReadOnly Seg As Segment
        Friend ReadOnly Kind As OperationState
        Friend ReadOnly T0 As Double
        Friend HomeAxis As Integer = -1
        Friend HomePos As Double
        Private ReadOnly L, A, D, Vp, Ta, Tc, Td, Sa As Double

        Friend Sub New(seg As Segment, v As Double, acc As Double, dec As Double, t0 As Double, kind As OperationState)
            Me.Seg = seg : Me.T0 = t0 : Me.Kind = kind
            L = seg.Length
            If Not (v > 0) OrElse Double.IsInfinity(v) OrElse L <= 0 Then Return ' instant
            A = If(acc > 0, acc, Double.PositiveInfinity)
            D = If(dec > 0, dec, Double.PositiveInfinity)
            Dim inf = Double.PositiveInfinity
            If A = inf AndAlso D = inf Then
                Vp = v
            ElseIf A = inf Then
                Vp = Math.Min(v, Math.Sqrt(2 * L * D))
            ElseIf D = inf Then
                Vp = Math.Min(v, Math.Sqrt(2 * L * A))
            Else
                Vp = Math.Min(v, Math.Sqrt(2 * L * A * D / (A + D)))
            End If
            Ta = Vp / A : Td = Vp / D
            Sa = Vp * Vp / (2 * A)
            Tc = Math.Max(0, (L - Sa - Vp * Vp / (2 * D)) / Vp)
        End Sub

        Friend ReadOnly Property EndTime As Double
            Get
                Return T0 + Ta + Tc + Td
            End Get
        End Property

        ''' <summary>Length travelled at time t.</summary>
        Friend Function Progress(t As Double) As Double
            Dim tau = t - T0, tt = Ta + Tc + Td
            If tau >= tt Then Return L
            If tau <= 0 Then Return 0
            If tau < Ta Then Return 0.5 * A * tau * tau
            If tau < Ta + Tc Then Return Sa + Vp * (tau - Ta)
            Return Math.Max(0, L - 0.5 * D * (tt - tau) ^ 2)
        End Function

        Friend Function Speed(t As Double) As Double
            Dim tau = t - T0, tt = Ta + Tc + Td
            If tau <= 0 OrElse tau >= tt Then Return 0
            If tau < Ta Then Return A * tau
            If tau < Ta + Tc Then Return Vp
            Return D * (tt - tau)
        End Function

        ''' <summary>Per-axis velocity: path speed times the direction of the path at s.</summary>
        Friend Function AxisVelocities(s As Double, t As Double) As Double()
            Dim n = Seg.Axes.Length
            Dim v(n - 1) As Double
            Dim sp = Speed(t)
            If sp = 0 OrElse L <= 0 Then Return v
            Dim h = Math.Max(L * 0.000001, 0.000000001)
            Dim s1 = Math.Min(s + h, L), s0 = Math.Max(s - h, 0)
            If s1 <= s0 Then Return v
            Dim p1 = Seg.PosAt(s1), p0 = Seg.PosAt(s0)
            For k = 0 To n - 1
                v(k) = sp * (p1(k) - p0(k)) / (s1 - s0)
            Next
            Return v
        End Function
    End Class

End Namespace
