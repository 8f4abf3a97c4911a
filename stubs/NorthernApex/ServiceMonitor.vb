' Stand-in for NorthernApex.Utility.ServiceMonitor (an outside library; this machine has no service control
' manager): a service is Running while <temp>/<name>.lock exists and names a live process (the lock file
' that mono-service -l: writes), else Stopped. As a service manager reports Running only once the start has
' finished, the process is StartPending until the WCF client endpoints of this program's config accept a
' connection. Polls once a second and raises StatusChanged with the first status after Start and with each
' change.
Imports System.Configuration
Imports System.IO
Imports System.Net.Sockets
Imports System.ServiceModel.Configuration
Imports System.ServiceProcess
Imports System.Threading

Namespace NorthernApex.Utility

    Public Class ServiceMonitor

        Public Delegate Sub StatusChangedDelegate(ByVal serviceName As String, ByVal status As ServiceControllerStatus)

        Public Event StatusChanged As StatusChangedDelegate

        Private Const POLL_MS As Integer = 1000

        Private ReadOnly mServiceName As String
        Private ReadOnly mLock As New Object
        Private mTimer As Timer
        Private mLastStatus As ServiceControllerStatus?

        Public Sub New(ByVal serviceName As String)
            mServiceName = serviceName
        End Sub

        Public Sub Start()
            SyncLock mLock
                If mTimer IsNot Nothing Then Return
                mLastStatus = Nothing
                mTimer = New Timer(AddressOf Poll, Nothing, 0, POLL_MS)
            End SyncLock
        End Sub

        Public Sub [Stop]()
            SyncLock mLock
                If mTimer IsNot Nothing Then mTimer.Dispose()
                mTimer = Nothing
            End SyncLock
        End Sub

        Private Sub Poll(ByVal state As Object)
            SyncLock mLock
                Dim status As ServiceControllerStatus = CurrentStatus()
                If mTimer Is Nothing OrElse status = mLastStatus Then Return
                mLastStatus = status
                RaiseEvent StatusChanged(mServiceName, status)
            End SyncLock
        End Sub

        Private Function CurrentStatus() As ServiceControllerStatus
            Dim lockFile As String = Path.Combine(Path.GetTempPath(), mServiceName & ".lock")
            Dim pid As Integer
            Try
                If File.Exists(lockFile) AndAlso Integer.TryParse(File.ReadAllText(lockFile).Trim(), pid) _
                    AndAlso Not Process.GetProcessById(pid).HasExited Then
                    Return If(mLastStatus.GetValueOrDefault() = ServiceControllerStatus.Running OrElse EndpointsAccept(),
                              ServiceControllerStatus.Running, ServiceControllerStatus.StartPending)
                End If
            Catch ex As ArgumentException
                ' No process has that id.
            End Try
            Return ServiceControllerStatus.Stopped
        End Function

        Private Shared Function EndpointsAccept() As Boolean
            Dim clients = TryCast(ConfigurationManager.GetSection("system.serviceModel/client"), ClientSection)
            If clients Is Nothing Then Return True
            Try
                For Each endpoint As ChannelEndpointElement In clients.Endpoints
                    Using connection As New TcpClient(endpoint.Address.Host, endpoint.Address.Port)
                    End Using
                Next
            Catch ex As SocketException
                Return False
            End Try
            Return True
        End Function

    End Class

End Namespace
