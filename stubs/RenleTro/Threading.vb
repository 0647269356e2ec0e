' Stand-in for the vendor's RenleTro.Threading: a class that runs ThreadMain on a thread of its own.
Namespace Threading

    Public MustInherit Class ThreadManager
        Private mThread As System.Threading.Thread
        Private mShutdownEvent As New System.Threading.ManualResetEvent(False)

        Public MustOverride ReadOnly Property Name As String

        Protected MustOverride Sub ThreadMain()

        Protected ReadOnly Property ShutdownEvent As System.Threading.ManualResetEvent
            Get
                Return mShutdownEvent
            End Get
        End Property

        Public ReadOnly Property IsRunning As Boolean
            Get
                Return mThread IsNot Nothing AndAlso mThread.IsAlive
            End Get
        End Property

        Public Overridable Sub Start()
            mShutdownEvent.Reset()
            mThread = New System.Threading.Thread(AddressOf ThreadMain) With {.Name = Name, .IsBackground = True}
            mThread.Start()
        End Sub

        Public Sub Shutdown()
            mShutdownEvent.Set()
        End Sub

        Public Function ShutdownWithWait(Timeout_ms As Integer) As Boolean
            Shutdown()
            Return mThread Is Nothing OrElse mThread.Join(Timeout_ms)
        End Function

        Public Shared Function ShutdownThreads(Timeout_ms As Integer, ParamArray Threads As ThreadManager()) As Boolean
            Dim Running = Threads.Where(Function(t) t IsNot Nothing).ToList()
            Running.ForEach(Sub(t) t.Shutdown())
            Dim Deadline As Date = Now.AddMilliseconds(Timeout_ms)
            Return Running.All(Function(t) t.mThread Is Nothing OrElse t.mThread.Join(CInt(Math.Max(0, (Deadline - Now).TotalMilliseconds))))
        End Function
    End Class

End Namespace
