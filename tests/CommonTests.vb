Imports System.IO
Imports System.Reflection
Imports Xunit

Public Class CommonTests
    ''' <summary>
    ''' The EventLog stub appends to this file and never clears it, so each test puts a Guid into
    ''' its message to find its own entry.
    ''' </summary>
    Private ReadOnly EventLogFile As String = AppDomain.CurrentDomain.BaseDirectory & "EventLog.txt"

    Private Function EventLogText() As String
        ' Before any entry has been written the file does not exist, so an empty text is returned
        ' and Assert.Contains fails instead of throwing.
        Return If(File.Exists(EventLogFile), File.ReadAllText(EventLogFile), "")
    End Function

    <Fact>
    Public Sub NewDecryptsTheDsnAndReadsTheSettings()
        Dim common As New Common.Common()
        Assert.Equal("Data Source=127.0.0.1;Initial Catalog=bms;User ID=bms;Password=bms", common.DSN)
        Assert.Equal(90000, common.StartJobInterval)
        Assert.Equal(300000, common.WatchJobInterval)
        Assert.Equal(10, common.MaximalStartDuration)
        Assert.Equal("BMS", common.EventLogName)
    End Sub

    <Fact>
    Public Sub NewThrowsWhenASettingIsMissing()
        Dim settingsFile As String = AppDomain.CurrentDomain.BaseDirectory & "bms_settings.xml"
        ' The settings file is restored in Finally. Tests run one at a time, so no other test can
        ' read the changed file meanwhile.
        Dim original As String = File.ReadAllText(settingsFile)
        Try
            ' Replace needs this exact element text. If the file spells it differently, nothing is
            ' removed, the constructor succeeds and the test fails.
            File.WriteAllText(settingsFile, original.Replace("<LogTarget>2</LogTarget>", ""))
            Assert.ThrowsAny(Of Exception)(Function() New Common.Common())
        Finally
            File.WriteAllText(settingsFile, original)
        End Try
    End Sub

    <Fact>
    Public Sub LogToTheSystemEventLogWritesTheEntryWithItsType()
        Dim message As String = "system log " & Guid.NewGuid().ToString()
        Call New Common.Common().Log("Test", message, EventLogEntryType.Warning, Common.Common.LogTarget.SystemEventLog)
        ' The expected source column is BMS, the EventLogName checked above, and not the Test
        ' passed to Log.
        Assert.Contains(vbTab & "Warning" & vbTab & "BMS" & vbTab & message & Environment.NewLine, EventLogText())
    End Sub

    <Fact>
    Public Sub LogToTheDatabaseCreatesAnEventLogEntry()
        Dim message As String = "database log " & Guid.NewGuid().ToString()
        Call New Common.Common().Log("Test", message, EventLogEntryType.Warning)
        ' COUNT(*) comes back as a 64-bit value, so it is compared with 1L.
        Assert.Equal(1L, Db.Scalar("SELECT COUNT(*) FROM EventLogEntry WHERE TypeId = @p0 AND Source = 'Test' AND EventDesc = @p1", CInt(EventLogEntryType.Warning), message))
    End Sub

    <Fact>
    Public Sub LogFallsBackToTheSystemEventLogWhenTheDatabaseCannotBeReached()
        Dim logger As New Common.Common()
        ' m_DSN is set by reflection because DSN is only read here. Appending Port=1 makes the
        ' connection fail. A renamed field makes GetField return Nothing, and SetValue then
        ' throws.
        GetType(Common.Common).GetField("m_DSN", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(logger, logger.DSN & ";Port=1")
        Dim message As String = "fall-back " & Guid.NewGuid().ToString()
        logger.Log("Test", message, EventLogEntryType.Information, Common.Common.LogTarget.Database)
        Dim text As String = EventLogText()
        Assert.Contains(vbTab & "Information" & vbTab & "BMS" & vbTab & message, text)
        ' The original entry must be followed on the next line by an Error entry from BMS. \r?\n
        ' accepts either newline style.
        Assert.Matches(message & "\r?\n.*\tError\tBMS\t", text)
    End Sub

    <Fact>
    Public Sub SendMailStoresTheMailInTheOutbox()
        Dim subject As String = "mail " & Guid.NewGuid().ToString()
        Call New Common.Common().SendMail("ops@localhost", subject, "body")
        Assert.Equal("ops@localhost", CStr(Db.Scalar("SELECT Recipient FROM Outbox WHERE Subject = @p0 AND Body = 'body' AND Sender = 'bms@localhost'", subject)))
    End Sub

    <Fact>
    Public Sub SendMailThrowsTheReturnedRowAsError()
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Call New Common.Common().SendMail("", "subject", "body"))
        Assert.Equal("Mail konnte nicht versendet werden. 1 SendMailMessage Kein Empfaenger angegeben", ex.Message)
    End Sub

End Class
