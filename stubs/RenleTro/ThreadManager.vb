' Stand-in for RenleTro.Threading.ThreadManager (an outside library that no registry serves): the base of
' the Core's manager threads. Start runs ThreadMain on its own thread; one manual-reset event is
' the stop request under the three names the managers wait on; an exception escaping ThreadMain is logged
' and the process lives on.
Imports System.Threading

Namespace RenleTro

    Public Module ThreadManagerDefaults
        Public Const DEFAULT_SHUTDOWN_PRIORITY As Integer = 0
    End Module

End Namespace

Namespace RenleTro.Threading

    Public MustInherit Class ThreadManager

        ''' <summary>The managers whose thread is running.</summary>
        Private Shared ReadOnly sRunning As New List(Of ThreadManager)

        Private mThread As Thread

        Protected ReadOnly cLogger As Logger = Logger.Instance

        ''' <summary>Set by Shutdown and Stop, and left set.</summary>
        Protected ReadOnly Property StopWaitHandle As New ManualResetEvent(False)
        Protected ReadOnly Property PauseHandle As WaitHandle = StopWaitHandle
        Protected ReadOnly Property ThreadShutdownRequestedEvent As WaitHandle = StopWaitHandle

        Public MustOverride ReadOnly Property Name As String

        Protected MustOverride Sub ThreadMain()

        Public Sub Start()
            If mThread IsNot Nothing AndAlso mThread.IsAlive Then Return
            SyncLock sRunning
                sRunning.Add(Me)
            End SyncLock
            mThread = New Thread(AddressOf Run) With {.Name = Name, .IsBackground = True}
            mThread.Start()
        End Sub

        Private Sub Run()
            Try
                ThreadMain()
            Catch ex As Exception
                Log(Logger.LogLevel.Error, "ThreadMain ended with an exception: {0}", ex)
            Finally
                SyncLock sRunning
                    sRunning.Remove(Me)
                End SyncLock
            End Try
        End Sub

        ''' <summary>Asks the thread to stop and returns at once. Every priority makes the same request.</summary>
        Public Sub Shutdown(Optional ByVal priority As Integer = DEFAULT_SHUTDOWN_PRIORITY)
            StopWaitHandle.Set()
        End Sub

        ''' <summary>Asks the thread to stop and waits up to timeoutMs; True when it has ended.</summary>
        Public Function [Stop](ByVal timeoutMs As Integer) As Boolean
            Shutdown()
            Return mThread Is Nothing OrElse mThread.Join(timeoutMs)
        End Function

        ''' <summary>True while no other core manager is shutting down (stop requested, thread still running).</summary>
        Protected ReadOnly Property IsCoreThreadShutdown As Boolean
            Get
                SyncLock sRunning
                    Return Not sRunning.Any(Function(m) m IsNot Me AndAlso m.StopWaitHandle.WaitOne(0))
                End SyncLock
            End Get
        End Property

        Protected Sub ThreadReady(ByVal manager As ThreadManager)
            Log(Logger.LogLevel.Debug, "{0} ready", manager.Name)
        End Sub

        Protected Sub ThreadDone(ByVal manager As ThreadManager)
            Log(Logger.LogLevel.Debug, "{0} done", manager.Name)
        End Sub

        Protected Sub ThreadShutdown()
            ThreadDone(Me)
        End Sub

        ''' <summary>Logs under this manager's name.</summary>
        Protected Sub Log(ByVal level As Logger.LogLevel, ByVal format As String, ByVal ParamArray args() As Object)
            Logger.Log(level, Name & ": " & format, args)
        End Sub

    End Class

End Namespace
