' Main window of the program: it hosts PLC.TreeView1 inside GroupBox3, polls the WMX3 engine and
' axis status through Timer1 and paints that status into labels, and guards the exit. Timer1 works
' one tick at a time: each tick stops it first and restarts it in Finally, so ticks never overlap
' and a slow or failing update only delays the next one. Closing goes through FormClosing, which
' refuses while any of PLC.Auto(0) to PLC.Auto(9) is set, and otherwise asks for confirmation
' unless CloseP was set by CloseProgram. Language changes arrive through the
' Language.FormLanguageChange event and are reapplied to the form outside design mode.
Imports System.ComponentModel
Imports System.Reflection
Imports Microsoft.Extensions.Logging

Public Class MainForm
    ''' <summary>
    ''' Created on the first read of Logger and cached; Logger is the only place that assigns it.
    ''' </summary>
    Private _logger As ILogger
    Protected ReadOnly Property Logger As ILogger
        Get
            If _logger Is Nothing Then
                _logger = Garretor.Logging.LoggerFactory.Instance.CreateLogger(Of MainForm)()
            End If

            Return _logger
        End Get
    End Property

    ''' <summary>
    ''' Module1.SetEnvironmentVariable runs before InitializeComponent, so the designer-created
    ''' controls are built after it. The language handler is subscribed once per instance.
    ''' </summary>
    Public Sub New()
        ' 此调用是设计器所必需的。
        Call Module1.SetEnvironmentVariable("C:\Program Files\SoftServo\WMX3\Lib")
        InitializeComponent()

        AddHandler Language.FormLanguageChange, AddressOf OnFormLanguageChange
        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub

    ''' <summary>
    ''' Shown in the designer property grid and marked localizable, so the tray icon text can come
    ''' from per-language resources; it reads and writes NotifyIcon1.Text directly with no backing
    ''' field.
    ''' </summary>
    <Browsable(True), Description("任务栏显示文本"), Category("PLC"), Localizable(True)>
    Public Property NotifyIconText() As String
        Get
            Return NotifyIcon1.Text
        End Get
        Set(value As String)
            NotifyIcon1.Text = value
        End Set
    End Property

    Private Sub OnFormLanguageChange(OldLanguage As Language.LanguageEnum, NewLanguage As Language.LanguageEnum)
        If Not DesignMode Then
            Call Language.SetLanguage(Me)
        End If
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not DesignMode Then

            ' Only the English system language triggers SetLanguage at load and records it as
            ' CurrentLanguage; for any other value the designer texts stay as built.
            Select Case Language.SysLanguage
                Case Language.LanguageEnum.英文
                    Call Language.SetLanguage(Me)
                    Language.CurrentLanguage = Language.SysLanguage
            End Select

            Me.Text = VersionStr()
            ' PLC.TreeView1 belongs to PLC; adding it here moves it into GroupBox3, where it is
            ' docked and restyled for the dark background.
            GroupBox3.Controls.Add(PLC.TreeView1)
            PLC.TreeView1.Dock = DockStyle.Fill
            PLC.TreeView1.BackColor = Color.Black
            PLC.TreeView1.BorderStyle = BorderStyle.None
            PLC.TreeView1.ForeColor = Color.White
            PLC.TreeView1.ImageList = ImageList1
            PLC.TreeView1.LineColor = Color.White
            ' The first tick comes only after the form is set up; from then on each tick restarts
            ' the timer itself.
            Timer1.Start()

        End If
    End Sub

    ''' <summary>
    ''' Set by CloseProgram to skip the quit confirmation; cleared when a close is refused because a
    ''' program is in auto mode.
    ''' </summary>
    Dim CloseP As Boolean

    Private Sub PLCForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Select Case Language.SysLanguage
            Case Language.LanguageEnum.英文
                ' Indexes 0 to 9 are checked; the first set PLC.Auto entry cancels the close
                ' before any confirmation is asked.
                For i = 0 To 9
                    If PLC.Auto(i) Then
                        MsgBox("running state is not allowed to exit the program ！", vbOKOnly, "Warning")
                        e.Cancel = True
                        CloseP = False
                        Return
                    End If
                Next

                ' CloseP being True means the close came from CloseProgram, so no question is
                ' asked.
                If Not CloseP = True Then
                    If MsgBox("Are you really going to quit?", vbQuestion + vbYesNo, "Confirm quit") = vbNo Then
                        e.Cancel = True
                        Return
                    End If
                End If
            Case Else
                For i = 0 To 9
                    If PLC.Auto(i) Then
                        MsgBox("运行状态不允许退出程序！", vbOKOnly, "警告")
                        e.Cancel = True '取消退出
                        CloseP = False
                        Return
                    End If
                Next
                If Not CloseP = True Then


                    If MsgBox("你真的要退出程序吗？", vbQuestion + vbYesNo, "退出确认") = MsgBoxResult.No Then
                        e.Cancel = True '取消退出
                        Return
                    End If
                End If
        End Select


        ' Reached only when the close was not cancelled: the form is hidden, polling stops, and
        ' then PLC.St.Stop and PLC.Colse run in that order.
        Me.Visible = False
        Timer1.Stop()
        PLC.St.Stop()
        PLC.Colse()
    End Sub

    Private Sub MainForm_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
        If Not DesignMode Then

            ' Keeps the taskbar button in step with the window state: minimized hides it and
            ' leaves the tray icon, while any other state shows it. Each property is assigned only
            ' when it differs.
            If Not ShowInTaskbar AndAlso Not Me.WindowState = FormWindowState.Minimized Then
                ShowInTaskbar = True
            End If
            If ShowInTaskbar AndAlso Me.WindowState = FormWindowState.Minimized Then
                ShowInTaskbar = False
            End If
        End If
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Try
            ' Stopping first means no tick starts while this one runs, even when a message box
            ' below blocks for a while.
            Timer1.Stop()
            Call Language.SyncLanguage()
            '当前轴引擎运行
            If PLC.Runing Then

                If Not NotifyIcon1.Visible Then NotifyIcon1.Visible = True
                ' Card engine colours are gray for idle, shutdown or unknown, yellow for running
                ' and light green for communicating; the axis block below swaps the yellow and the
                ' green.
                Select Case Wmx_Card.EngineStatus.State
                    Case WMX3ApiCLR.EngineState.Idle, WMX3ApiCLR.EngineState.Shutdown, WMX3ApiCLR.EngineState.Unknown
                        If Not EngineStatus.ForeColor = Color.Gray Then EngineStatus.ForeColor = Color.Gray
                    Case WMX3ApiCLR.EngineState.Running
                        If Not EngineStatus.ForeColor = Color.Yellow Then EngineStatus.ForeColor = Color.Yellow
                    Case WMX3ApiCLR.EngineState.Communicating
                        If Not EngineStatus.ForeColor = Color.LightGreen Then EngineStatus.ForeColor = Color.LightGreen
                End Select

                Select Case Wmx_Axis.AxisStatus.EngineState
                    Case WMX3ApiCLR.EngineState.Idle, WMX3ApiCLR.EngineState.Shutdown, WMX3ApiCLR.EngineState.Unknown
                        If Not CommunicatStatus.ForeColor = Color.Gray Then CommunicatStatus.ForeColor = Color.Gray
                    Case WMX3ApiCLR.EngineState.Running
                        If Not CommunicatStatus.ForeColor = Color.LightGreen Then CommunicatStatus.ForeColor = Color.LightGreen
                    Case WMX3ApiCLR.EngineState.Communicating
                        If Not CommunicatStatus.ForeColor = Color.Yellow Then CommunicatStatus.ForeColor = Color.Yellow

                End Select
                If Wmx_Axis.AxisStatus.EmergencyStop Then
                    If Not EmergencyStop.ForeColor = Color.Red Then
                        EmergencyStop.ForeColor = Color.Red
                    End If
                Else
                    If Not EmergencyStop.ForeColor = Color.LightGreen Then
                        EmergencyStop.ForeColor = Color.LightGreen
                    End If
                End If

                ' Each label is written only when its text differs, which avoids a repaint every
                ' tick; each value is read twice, once for the comparison and once for the
                ' assignment.
                If Not EngineStatus.Text = Wmx_Card.EngineStatus.State.ToString Then EngineStatus.Text = Wmx_Card.EngineStatus.State.ToString
                If Not CommunicatStatus.Text = Wmx_Axis.AxisStatus.EngineState.ToString Then CommunicatStatus.Text = Wmx_Axis.AxisStatus.EngineState.ToString
                If Not NumOfInterrupts.Text = Wmx_Axis.AxisStatus.NumOfInterrupts.ToString Then NumOfInterrupts.Text = Wmx_Axis.AxisStatus.NumOfInterrupts.ToString
                If Not EmergencyStop.Text = Wmx_Axis.AxisStatus.EmergencyStopLevel.ToString Then EmergencyStop.Text = Wmx_Axis.AxisStatus.EmergencyStopLevel.ToString

                ' Only the cycle time and cycle counter at index 0 are shown.
                If Not CycleTimeMilliseconds1.Text = Module1.Format(Wmx_Axis.AxisStatus.CycleTimeMilliseconds(0), 3) & "ms" Then CycleTimeMilliseconds1.Text = Module1.Format(Wmx_Axis.AxisStatus.CycleTimeMilliseconds(0), 3) & "ms"
                If Not CycleCounter1.Text = Wmx_Axis.AxisStatus.CycleCounter(0).ToString Then CycleCounter1.Text = Wmx_Axis.AxisStatus.CycleCounter(0).ToString

                ' RunTime and RealTime come from PLC.DoWork and get an ms suffix.
                If Not RunTime.Text = PLC.DoWork.RunTime.ToString & "ms" Then RunTime.Text = PLC.DoWork.RunTime.ToString & "ms"
                If Not RealTime.Text = PLC.DoWork.RealTime.ToString & "ms" Then RealTime.Text = PLC.DoWork.RealTime.ToString & "ms"
                If Not Counter.Text = PLC.St.Elapsed.ToString Then Counter.Text = PLC.St.Elapsed.ToString
            End If
            If PLC.Runing Then
                ' The status box blinks green and black with the 500 ms pulse, and is red once the
                ' PLC has stopped.
                If PLC.Pulse_500ms Then
                    If Not RunStates.BackColor = Color.Green Then RunStates.BackColor = Color.Green
                Else
                    If Not RunStates.BackColor = Color.Black Then RunStates.BackColor = Color.Black
                End If
            Else
                If Not RunStates.BackColor = Color.Red Then RunStates.BackColor = Color.Red

            End If
        Catch ex As Exception
            ' Any error is logged and also shown in a blocking message box; Finally still decides
            ' whether the timer restarts.
            Call Logger.LogError(ex, "Timer1_Tick")
            MsgBox(ex.ToString)
        Finally
            ' A set save flag for the current program consumes the flag and closes the form
            ' instead of restarting the timer, so no further ticks run. A close that an auto mode
            ' cancels clears CloseP, and the timer goes on.
            If PLC.SaveBase(PLC.ProgramNum) Then '保存
                ' The flag is cleared before CloseProgram so that a later tick does not close
                ' again.
                PLC.SaveBase(PLC.ProgramNum) = False
                Call CloseProgram()
                If Not CloseP Then Timer1.Start()
            Else
                Timer1.Start()
            End If

        End Try


    End Sub

    ''' <summary>
    ''' Marks the close as started by the program so FormClosing skips the confirmation; the
    ''' auto-mode check still applies and can cancel the close.
    ''' </summary>
    Public Sub CloseProgram()
        CloseP = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Double-clicking the tray icon toggles between minimized and normal; on restore the tree is
    ''' fully expanded.
    ''' </summary>
    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Select Case Me.WindowState
            Case FormWindowState.Minimized
                Me.WindowState = FormWindowState.Normal
                PLC.TreeView1.ExpandAll()
            Case Else
                Me.WindowState = FormWindowState.Minimized
        End Select
    End Sub

    ''' <summary>
    ''' Restores the window and expands the tree as the tray double-click does, or only focuses the
    ''' form when it is not minimized.
    ''' </summary>
    Private Sub 显示窗口ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 显示窗口ToolStripMenuItem.Click
        If Me.WindowState = FormWindowState.Minimized Then
            Me.WindowState = FormWindowState.Normal
            PLC.TreeView1.ExpandAll()
        Else
            Me.Focus()
        End If
    End Sub

    Private Sub 退出程序ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 退出程序ToolStripMenuItem.Click
        ' Goes through FormClosing, so the auto-mode check applies, and so does the confirmation
        ' unless CloseP is already set.
        Me.Close()
    End Sub
    ''' <summary>
    ''' Builds the window title as the entry assembly's title, then " Version: V", then its
    ''' informational version. For example, title App and version 1.2 give "App Version: V1.2". It
    ''' returns an empty string when there is no entry assembly or no informational version
    ''' attribute, and both language branches produce the same text.
    ''' </summary>
    Public Shared Function VersionStr() As String
        VersionStr = ""
        ' The null-conditional operator turns a missing entry assembly into Nothing, so this check
        ' also covers that case.
        If Not System.Reflection.Assembly.GetEntryAssembly?.GetCustomAttribute(Of System.Reflection.AssemblyInformationalVersionAttribute) Is Nothing Then
            Select Case Language.SysLanguage
                Case Language.LanguageEnum.英文
                    VersionStr = System.Reflection.Assembly.GetEntryAssembly.GetCustomAttribute(Of System.Reflection.AssemblyTitleAttribute).Title & String.Format(" Version: V" & System.Reflection.Assembly.GetEntryAssembly.GetCustomAttribute(Of System.Reflection.AssemblyInformationalVersionAttribute).InformationalVersion)
                Case Else
                    VersionStr = System.Reflection.Assembly.GetEntryAssembly.GetCustomAttribute(Of System.Reflection.AssemblyTitleAttribute).Title & String.Format(" Version: V" & System.Reflection.Assembly.GetEntryAssembly.GetCustomAttribute(Of System.Reflection.AssemblyInformationalVersionAttribute).InformationalVersion)
            End Select

        End If

    End Function
End Class
