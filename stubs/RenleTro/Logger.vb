' Stand-in for RenleTro.Logger (an outside library that no registry serves): a shared logger that drops
' entries more detailed than its current level and hands the rest to its registered listeners.
Namespace RenleTro

    Public Class Logger

        ''' <summary>
        ''' Syslog order: Emergency is the most severe (lowest value), Debug the most detailed. The other
        ''' names the callers use for one level share its value.
        ''' </summary>
        Public Enum LogLevel
            Emergency = 0
            Alert = 1
            Critical = 2
            SEVERE = Critical
            [Error] = 3
            ERR = [Error]
            OmegaError = [Error]
            Warning = 4
            Info = 6
            Information = Info
            Debug = 7
            HIGH_TYPICAL_DEBUG = Debug
            LOW_SPECIFIC_DEBUG = Debug
        End Enum

        Private Shared ReadOnly sListeners As New List(Of EventLogListener)

        Public Shared ReadOnly Property Instance As New Logger()

        ''' <summary>Entries more detailed than this level are not written.</summary>
        Public Shared Property Level As LogLevel = LogLevel.Info

        ''' <summary>Starts afresh: no listeners, the default level.</summary>
        Public Shared Sub Init()
            SyncLock sListeners
                sListeners.Clear()
            End SyncLock
            Level = LogLevel.Info
        End Sub

        Public Shared Sub Register(ByVal listener As EventLogListener)
            SyncLock sListeners
                sListeners.Add(listener)
            End SyncLock
        End Sub

        ''' <summary>Formats the entry only when arguments are given, so a plain message may hold braces.</summary>
        Public Shared Sub Log(ByVal entryLevel As LogLevel, ByVal format As String, ByVal ParamArray args() As Object)
            If entryLevel > Level Then Return
            Dim text As String = If(args Is Nothing OrElse args.Length = 0, format, String.Format(format, args))
            SyncLock sListeners
                For Each listener As EventLogListener In sListeners
                    listener.Write(entryLevel, text)
                Next
            End SyncLock
        End Sub

        Public Shared Sub Warn(ByVal message As String, Optional ByVal ex As Exception = Nothing)
            Log(LogLevel.Warning, If(ex Is Nothing, message, message & " " & ex.ToString()))
        End Sub

        Public Shared Sub Add(ByVal ex As Exception, ByVal fileName As String, ByVal methodName As String)
            Log(LogLevel.Error, "{0}.{1}: {2}", fileName, methodName, ex)
        End Sub

        Public NotInheritable Class DiagnosticsLogger
            Public Shared Sub WriteLine(ByVal entryLevel As LogLevel, ByVal format As String, ByVal ParamArray args() As Object)
                Log(entryLevel, format, args)
            End Sub
        End Class

    End Class

    ''' <summary>Writes the entries up to its own level to an event log under the given source.</summary>
    Public Class EventLogListener
        Private ReadOnly mLevel As Logger.LogLevel
        Private ReadOnly mEventLog As EventLog

        Public Sub New(ByVal level As Logger.LogLevel, ByVal source As String, ByVal logName As String)
            mLevel = level
            mEventLog = New EventLog(logName) With {.Source = source}
        End Sub

        Friend Sub Write(ByVal entryLevel As Logger.LogLevel, ByVal text As String)
            If entryLevel > mLevel Then Return
            Dim type As EventLogEntryType = EventLogEntryType.Information
            If entryLevel <= Logger.LogLevel.Error Then
                type = EventLogEntryType.Error
            ElseIf entryLevel = Logger.LogLevel.Warning Then
                type = EventLogEntryType.Warning
            End If
            mEventLog.WriteEntry(text, type)
        End Sub
    End Class

End Namespace
