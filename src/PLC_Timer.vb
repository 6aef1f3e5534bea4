''' <summary>
''' Repeating timer that runs Work on each cycle and records the cycle period and the work time.
''' </summary>
Public Class PLC_Timer
    Private ReadOnly T As System.Timers.Timer
    Friend st As New Stopwatch
    Public Delegate Sub Th_Work(ByVal Name As String)
    Private ReadOnly Work As Th_Work
    Friend Name As String
    Private RunTimeT As Long, RealTimeT As Long
    Public ReadOnly Property RunTime As Long
        Get
            Return RunTimeT
        End Get
    End Property
    Public ReadOnly Property RealTime As Long
        Get
            Return RealTimeT
        End Get
    End Property
    Private Enabled As Boolean
    ''' <summary>
    ''' The timer fires once per arming. Work2 re-arms it after each run, so cycles never
    ''' overlap.
    ''' </summary>
    Public Sub Start()
        T.AutoReset = False
        T.Start()
        st.Restart()
        Enabled = True
    End Sub
    Public Sub [Stop]()
        T.Stop()
        st.Stop()
        Enabled = False
    End Sub
    Public ReadOnly Property IsAlive
        Get
            Return Enabled
        End Get
    End Property

    Private IntervalT As Double = 1
    ''' <summary>
    ''' Values below 1 are kept as 1. Anything under 16 runs the timer at one 15.625 ms tick (1/64 s,
    ''' the step Time.Ex counts per scan), while the getter still returns the stored value.
    ''' </summary>
    Public Property Interval As Integer
        Get
            Return IntervalT
        End Get
        Set(value As Integer)
            If value < 1 Then
                IntervalT = 1
            Else
                IntervalT = value
            End If
            If T IsNot Nothing Then
                If IntervalT < 16 Then
                    T.Interval = 15.625
                Else
                    T.Interval = IntervalT
                End If
            End If
        End Set
    End Property
    Public Sub New(Work As Th_Work, Name As String, Optional Interval As Integer = 1)
        Me.Work = Work
        Me.Name = Name
        ' T is still Nothing here, so the setter only stores the value. The timer interval is
        ' chosen in the lines below.
        Me.Interval = Interval
        If Interval < 16 Then
            T = New System.Timers.Timer(15.625)
        Else
            T = New System.Timers.Timer(Me.Interval)
        End If
        AddHandler T.Elapsed, AddressOf Work2
    End Sub
    Private Sub Work2(sender As Object, e As System.Timers.ElapsedEventArgs)

        Try
            ' RunTime is the time from the previous cycle start, or from Start, to this one.
            ' RealTime is how long Work took.
            RunTimeT = st.ElapsedMilliseconds
            st.Restart()
            Work.Invoke(Name)
            RealTimeT = st.ElapsedMilliseconds
        Catch ex As Exception

        Finally
            ' Once PLC.Runing is false or Stop was called, the timer is not re-armed, and IsAlive turns False.
            If PLC.Runing AndAlso Enabled Then
                T.Start()
            Else
                Enabled = False
            End If

        End Try

    End Sub
End Class
