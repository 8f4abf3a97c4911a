Imports System.Threading
Imports System.Windows.Forms
Imports RenleTro
Imports RenleTro.Threading
Imports NorthernApex.Windows.Forms

' The rules the Core and UI rest on in the stand-ins for the outside libraries (stubs/RenleTro, stubs/NorthernApex).
Public Class StubTests

    ''' <summary>
    ''' A unique directory for each run. Logged searches it and RemoveEventLog deletes it.
    ''' </summary>
    Private Shared ReadOnly EventLogDirectory As String = IO.Path.Combine(IO.Path.GetTempPath(), "cabinetrack-stub-tests-" & Guid.NewGuid().ToString("N"))

    ''' <summary>Runs ThreadMain: waits for the stop request, or throws when asked to.</summary>
    Private Class Worker : Inherits ThreadManager
        ''' <summary>
        ''' Signalled as soon as ThreadMain starts, so a test knows the thread really ran.
        ''' </summary>
        Public ReadOnly Started As New ManualResetEvent(False)
        Public Failure As Exception
        Public Overrides ReadOnly Property Name As String
            Get
                Return "Test worker"
            End Get
        End Property
        Protected Overrides Sub ThreadMain()
            Started.Set()
            ' A set Failure makes ThreadMain throw before it waits.
            If Failure IsNot Nothing Then Throw Failure
            ' Blocks until Stop signals the wait handle.
            StopWaitHandle.WaitOne()
        End Sub
    End Class

    ''' <summary>The logger writes to this test's event log (files under EventLogDirectory).</summary>
    Private Shared Sub LogToEventLog()
        ' With the local: prefix, Mono's EventLog keeps its entries as files in this directory,
        ' which Logged reads back.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & EventLogDirectory)
        Logger.Init()
        Logger.Register(New EventLogListener(Logger.LogLevel.LOW_SPECIFIC_DEBUG, "CabineTRACK Stub Tests", "CabineTRACKTests"))
    End Sub

    Private Shared Function Logged(ByVal text As String) As Boolean
        ' Returns False when nothing has been logged yet, because the directory does not exist
        ' then. Otherwise it searches the text of every file below it.
        Return IO.Directory.Exists(EventLogDirectory) AndAlso IO.Directory.GetFiles(EventLogDirectory, "*", IO.SearchOption.AllDirectories).Any(Function(f) IO.File.ReadAllText(f).Contains(text))
    End Function

    <OneTimeTearDown>
    Public Sub RemoveEventLog()
        If IO.Directory.Exists(EventLogDirectory) Then IO.Directory.Delete(EventLogDirectory, True)
    End Sub

    <Test>
    Public Sub ThreadManagerRunsThreadMainUntilStopped()
        Dim w As New Worker
        w.Start()
        Assert.That(w.Started.WaitOne(5000), [Is].True)
        ' Stop must report within 5 s that the thread has ended.
        Assert.That(w.Stop(5000), [Is].True)
    End Sub

    <Test>
    Public Sub ExceptionEscapingThreadMainIsLogged()
        LogToEventLog()
        ' The GUID makes the message unique, so the search can only match this test's entry.
        Dim w As New Worker With {.Failure = New InvalidOperationException("worker failed " & Guid.NewGuid().ToString())}
        w.Start()
        ' Stop still succeeds when the thread has already died from the exception.
        Assert.That(w.Stop(5000), [Is].True)
        Assert.That(Logged(w.Failure.Message), [Is].True)
    End Sub

    <Test>
    Public Sub LoggerWritesOnlyUpToTheCurrentLevel()
        LogToEventLog()
        ' At Warning, SEVERE is written and Info is not. Both the shared Log and Instance.Log are
        ' checked.
        Logger.Level = Logger.LogLevel.Warning
        Dim kept = "kept " & Guid.NewGuid().ToString(), dropped = "dropped " & Guid.NewGuid().ToString()
        Logger.Log(Logger.LogLevel.SEVERE, kept)
        Logger.Instance.Log(Logger.LogLevel.Info, dropped)
        Assert.That(Logged(kept), [Is].True)
        Assert.That(Logged(dropped), [Is].False)
    End Sub

    <Test>
    Public Sub FormIsValidOnlyWhileEveryRuleHolds()
        Dim v As New FormValidator, name As New TextBox, key As New TextBox
        Dim reports As New List(Of String)
        AddHandler v.ControlValidated, Sub(c As Control, valid As Boolean) reports.Add(c.Text & "=" & valid)
        ' Adding the rule puts "Station1" into the name box, which matches the pattern. That gives
        ' the first report.
        ValidateControlValue.AddRegexRule(v, name, "Station1", "^[A-Za-z][A-Za-z0-9]*$", False)
        ' The key box starts empty and fails the four-character rule, so it reports "=False".
        ValidateControlValue.AddRegexWithCustomRule(v, key, Nothing, Function(c As Control) c.Text.Length = 4, False)
        Assert.That(name.Text, [Is].EqualTo("Station1"))
        Assert.That(v.IsValid, [Is].False)
        key.Text = "ABCD"
        Assert.That(v.IsValid, [Is].True)
        ' "1Station" begins with a digit, so the form is no longer valid.
        name.Text = "1Station"
        Assert.That(v.IsValid, [Is].False)
        ' Each validation is reported in order, as the control's text followed by its result.
        Assert.That(reports, [Is].EqualTo({"Station1=True", "=False", "ABCD=True", "1Station=False"}))
    End Sub

    <Test>
    Public Sub LicenceDecryptRefusesEveryKey()
        ' The test passes if Decrypt throws any exception for this key on this machine.
        Assert.That(Sub() NorthernApex.Wrapper.Decrypt(NorthernApex.Wrapper.GetMachineId(), Convert.FromBase64String("QUJDfERFRg==")), Throws.Exception)
    End Sub

End Class
