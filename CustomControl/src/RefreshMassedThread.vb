Imports System.Threading
Imports System.Diagnostics
Imports System.Windows.Forms
Imports System.Drawing

Namespace CustomControl

    ''' <summary>
    ''' Raises Refresh in a loop on its own thread, roughly every 10 ms plus handler time. Handlers
    ''' run on that worker thread, so any control access must be marshalled to the UI thread. The
    ''' thread is a foreground thread, so Stop must be called before the process can exit.
    ''' </summary>
    MustInherit Class RefreshMassedThread
#Region "private variables"
        Private _Running As Boolean
        Private _ExecutingEvent As Boolean
        Private _StopRightNow As Boolean
        Private Threader As Thread
#End Region

        Public Event Refresh(ByVal [state] As Object)

        Public Sub New()
            Me.New(New Object())
        End Sub

        ''' <summary>
        ''' The worker starts inside the constructor, so Refresh can fire before a handler is
        ''' attached.
        ''' </summary>
        Public Sub New(ByVal state As Object)
            Me.State = state
            _Running = True
            Threader = New Thread(New ParameterizedThreadStart(AddressOf Run))
            Threader.Start(state)
        End Sub

        Public ReadOnly Property [Alive]() As Boolean
            Get
                ' A thread inside Thread.Sleep reports WaitSleepJoin, so this reads False during
                ' most pauses between refreshes.
                Return Threader.ThreadState = System.Threading.ThreadState.Running
            End Get
        End Property

        ''' <summary>
        '''  Something from outside modified my state and would like me to update
        '''  This method first tells me to stop; the old worker ends after its current Refresh
        ''' </summary>
        Public Sub UpdateThread()
            StopRightNow()
            _StopRightNow = False
            Threader = New Thread(New ParameterizedThreadStart(AddressOf Run))
            Threader.Start(State)
        End Sub

        ''' <summary>
        ''' Something from outside modified my state and would like me to update
        ''' </summary>
        Public Sub UpdateThread(ByVal state As Object)
            Me.State = state
            UpdateThread()
        End Sub

        ''' <summary>
        '''You cannot change _state externally, you can only read it
        ''' </summary>
        Public state As Object

        ''' <summary>
        ''' The loop ends after the current handler and sleep, and the thread is not joined.
        ''' _Running is never set back to True, so any thread started afterwards exits at once.
        ''' </summary>
        Public Sub [Stop]()
            _Running = False
        End Sub

#Region "private methods"
        Private Sub StopRightNow()
            _StopRightNow = True
        End Sub


        ''' <summary>
        ''' Run receives the State value current at thread start. Later changes to State reach
        ''' handlers only after a restart.
        ''' </summary>
        Private Sub Run(ByVal state As Object)
            While _Running AndAlso Not _StopRightNow AndAlso Threader Is Thread.CurrentThread
                _ExecutingEvent = True
                OnRefresh(state)
                _ExecutingEvent = False
                Thread.Sleep(10)
            End While
        End Sub

        Private Sub OnRefresh(ByVal state As Object)
            RaiseEvent Refresh(state)
        End Sub
#End Region
    End Class

End Namespace
