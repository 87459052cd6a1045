' Stand-in for the maker's RenleTro.Threading library, which can't be had here:
' a base class that runs ThreadMain on a thread of its own until it is asked to shut down.
Namespace RenleTro.Threading

    Public MustInherit Class ThreadManager

        Private mThread As System.Threading.Thread
        Private ReadOnly mShutdownEvent As New System.Threading.ManualResetEvent(False)

        ' Signalled once a shutdown has been asked for; ThreadMain watches it and returns.
        Protected ReadOnly Property ShutdownEvent() As System.Threading.ManualResetEvent
            Get
                Return mShutdownEvent
            End Get
        End Property

        ' The name given to the thread.
        Public Overridable ReadOnly Property Name() As String
            Get
                Return Me.GetType().Name
            End Get
        End Property

        ' The work of the thread; it returns once ShutdownEvent is signalled.
        Protected MustOverride Sub ThreadMain()

        ' Starts ThreadMain on its own (background) thread, unless it is running already.
        Public Sub Start()
            If IsRunning() Then Return
            mShutdownEvent.Reset()
            mThread = New System.Threading.Thread(AddressOf ThreadMain)
            mThread.IsBackground = True
            mThread.Name = Name
            mThread.Start()
        End Sub

        ' Asks the thread to end and returns at once.
        Public Sub Shutdown()
            mShutdownEvent.Set()
        End Sub

        ' Asks the thread to end and waits up to Timeout_ms for it; True when it has ended.
        Public Function ShutdownWithWait(ByVal Timeout_ms As Integer) As Boolean
            Shutdown()
            If mThread Is Nothing Then Return True
            Return mThread.Join(Timeout_ms)
        End Function

        Public Function IsRunning() As Boolean
            Return mThread IsNot Nothing AndAlso mThread.IsAlive
        End Function

    End Class

End Namespace
