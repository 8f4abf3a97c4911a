' Runs the core as a Windows service. Main hands a SvcMain instance to the service control
' manager, and the constructor binds the service's event log to its log and source. OnStart sets
' up logging, obtains the SystemManager, wraps it in the core service, opens two WCF hosts and
' then starts the manager. OnStop shuts down and stops the manager before closing both hosts, so
' it relies on mSysMgr, mHost and mDataHost having been set by OnStart.
Imports System.ServiceModel
Imports RenleTro
Imports RenleTro.Logger
Imports CabineTRACKCoreLibrary

Namespace Global.CabineTRACK_Core
''' <summary>
''' CabineTRACK Core Service
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class SvcMain
    Inherits System.ServiceProcess.ServiceBase

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' The event log source.
    ''' </summary>
    Public Const EVENTLOGGER_SOURCE As String = "CabineTRACK Core"

    ''' <summary>
    ''' The log name.
    ''' </summary>
    Public Const EVENTLOGGER_LOGNAME As String = "CabineTRACK"

    Protected mSysMgr As SystemManager

    Protected mHost As ServiceHost
    Protected mDataHost As ServiceHost
    Protected mCabineTRACKCoreService As CabineTRACKCoreService

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Me.EventLog.Log = EVENTLOGGER_LOGNAME
        Me.EventLog.Source = EVENTLOGGER_SOURCE
        ' Registering a new event source needs administrative rights; once it is registered, later
        ' starts skip this call.
        If Not System.Diagnostics.EventLog.SourceExists(EVENTLOGGER_SOURCE) Then
            System.Diagnostics.EventLog.CreateEventSource(EVENTLOGGER_SOURCE, EVENTLOGGER_LOGNAME)
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If components IsNot Nothing Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> _
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SvcMain}
        ' ServiceBase.Run blocks until the services it was given stop, so Main returns only after
        ' shutdown.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceName = "CabineTRACK_Core"
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)

        Me.EventLog.WriteEntry("Service started.", EventLogEntryType.Information)

        ' Logging is set up and the event log listener is registered before the manager and hosts
        ' are created, so later start-up steps can already log.
        Logger.Init()
        Logger.Register(New EventLogListener(LogLevel.LOW_SPECIFIC_DEBUG, EVENTLOGGER_SOURCE, EVENTLOGGER_LOGNAME))

        mSysMgr = SystemManager.GetInstance()
        mCabineTRACKCoreService = New CabineTRACKCoreService(mSysMgr)

        ' A host built from a ready-made object sends every call to this single
        ' CabineTRACKCoreService instance. The data host below is given only a type, so WCF
        ' creates the CabineTRACKData instances itself.
        mHost = New ServiceHost(mCabineTRACKCoreService)
        mHost.Open()

        mDataHost = New ServiceHost(GetType(CabineTRACKData))
        mDataHost.Open()

        ' Both hosts are already open at this point, so calls can arrive before Start has run.
        mSysMgr.Start()

    End Sub

    Protected Overrides Sub OnStop()

        Me.EventLog.WriteEntry("Service control stopped.", EventLogEntryType.Information)
        mSysMgr.Shutdown(DEFAULT_SHUTDOWN_PRIORITY)
        ' The managers stop their workers (up to 10 s each) before the hosts close and the process ends.
        mSysMgr.Stop(25000)
        mHost.Close()
        mDataHost.Close()

    End Sub

End Class
End Namespace
