' Stand-in for System.Diagnostics.EventLog and EventLogEntryType: the Windows Event Log can't
' be had here. Each entry is appended to the plain text file EventLog.txt in the application
' base directory, one line of time, type, source and message, separated by tabs.
Namespace System.Diagnostics

    Public Enum EventLogEntryType
        [Error] = 1
        Warning = 2
        Information = 4
    End Enum

    Public Class EventLog
        Private Shared ReadOnly m_Sources As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Shared Function SourceExists(ByVal source As String) As Boolean
            Return m_Sources.Contains(source)
        End Function

        Public Shared Sub CreateEventSource(ByVal source As String, ByVal logName As String)
            m_Sources.Add(source)
        End Sub

        Public Shared Sub WriteEntry(ByVal source As String, ByVal message As String, ByVal type As EventLogEntryType)
            IO.File.AppendAllText(AppDomain.CurrentDomain.BaseDirectory & "EventLog.txt",
                String.Join(vbTab, Date.Now.ToString("s"), type.ToString(), source, message) & Environment.NewLine)
        End Sub
    End Class

End Namespace
