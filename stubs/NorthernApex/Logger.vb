' Stand-in for NorthernApex.Logger (an outside library that no registry serves): writes each entry as a
' line on the standard error stream, dropping those more detailed than the current level.
Imports System.Runtime.CompilerServices

Namespace NorthernApex

    Public Class Logger

        Public Enum LogLevel
            [Error] = 0
            Warning = 1
            Information = 2
            Debug = 3
        End Enum

        ''' <summary>Entries more detailed than this level are not written.</summary>
        Public Shared Property Level As LogLevel = LogLevel.Information

        ''' <summary>Formats the entry only when arguments are given, so a plain message may hold braces.</summary>
        Public Shared Sub Write(ByVal entryLevel As LogLevel, ByVal format As String, ByVal ParamArray args() As Object)
            If entryLevel > Level Then Return
            Dim text As String = If(args Is Nothing OrElse args.Length = 0, format, String.Format(format, args))
            Console.Error.WriteLine("{0:yyyy-MM-dd HH:mm:ss} {1}: {2}", Date.Now, entryLevel, text)
        End Sub

        Public Shared Sub WriteLine(ByVal entryLevel As LogLevel, ByVal format As String, ByVal ParamArray args() As Object)
            Write(entryLevel, format, args)
        End Sub

        ''' <summary>Logs a method's message; with no method named, the calling method's name.</summary>
        Public Sub Log(ByVal entryLevel As LogLevel, <CallerMemberName> Optional ByVal methodName As String = "", Optional ByVal message As String = "")
            Write(entryLevel, "{0}: {1}", methodName, message)
        End Sub

    End Class

End Namespace

Namespace NorthernApex.CabineTRACK

    Public Module Omega
        Public Sub LogMessage(ByVal entryLevel As Logger.LogLevel, ByVal format As String, ByVal ParamArray args() As Object)
            Logger.Write(entryLevel, format, args)
        End Sub
    End Module

End Namespace
