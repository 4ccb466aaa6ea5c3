Imports System.Data
Imports System.IO
Imports DataAccess
Imports Xunit
Imports JobType = Common.Common.JobType
Imports NotificationType = Common.Common.NotificationType

Public Class JobTests
    Private ReadOnly Bms As New Common.Common()

    ' A program with one start job and one notification of the given type.
    Private Function NewNotification(ByVal typeId As Integer, ByVal notiParamValue As String, ByRef jobId As Integer) As Integer
        ' The GUID makes every program name unique, so queries filtered by this ProgrammId only
        ' see rows made here; the new job id goes back through the ByRef jobId.
        Dim programmId As Integer = Db.NewProgramm("Prog " & Guid.NewGuid().ToString("N"))
        jobId = Db.NewJob(programmId, JobType.StartJob)
        ' Titel and Meldung hold the ##PROG_NAME## placeholder, which the send test expects to be
        ' replaced by the program name; IsMitFehlerText is TRUE so the error text is appended.
        Db.Scalar("INSERT INTO Benachrichtigung (ProgrammId, BenachrichtigungTypId, Titel, Meldung, IsMitFehlerText, eMail, NotiParamValue) " &
                  "VALUES (@p0, @p1, 'Fehler in ##PROG_NAME##', 'Job von ##PROG_NAME##', TRUE, 'ops@localhost', @p2)", programmId, typeId, notiParamValue)
        Return programmId
    End Function

    <Fact>
    Public Sub GetNotificationsReturnsTheProgramsNotificationsWithItsName()
        Dim jobId As Integer
        Dim programmId As Integer = NewNotification(NotificationType.File, "/tmp/x.txt", jobId)
        ' This call creates a second, separate program, so its mail notification must not show up
        ' in the first program's result.
        NewNotification(NotificationType.Mail, Nothing, jobId)
        Dim ds As New DataSet()
        Job.GetNotifications(Bms, programmId, ds)
        ' A single row proves GetNotifications filters by the given programmId and joins in the
        ' program's name.
        Assert.Single(ds.Tables(0).Rows)
        Dim row As DataRow = ds.Tables(0).Rows(0)
        Assert.Equal(CStr(Db.Scalar("SELECT ProgrammName FROM Programm WHERE ProgrammId = @p0", programmId)), CStr(row("ProgrammName")))
        Assert.Equal("/tmp/x.txt", CStr(row("NotiParamValue")))
    End Sub

    <Fact>
    Public Sub SendNotificationWritesFileAndMailLogsAndCounts()
        ' GetTempFileName creates an empty file; the file notification writes to this path, and
        ' the same string serves as mail recipient so the Outbox row can be found by it.
        Dim path As String = System.IO.Path.GetTempFileName()
        Dim jobId As Integer
        Dim programmId As Integer = NewNotification(NotificationType.File, path, jobId)
        Db.Scalar("INSERT INTO Benachrichtigung (ProgrammId, BenachrichtigungTypId, Titel, Meldung, eMail) VALUES (@p0, @p1, 'Mail ##PROG_NAME##', 'Mail', @p2)", programmId, CInt(NotificationType.Mail), path)
        Dim name As String = CStr(Db.Scalar("SELECT ProgrammName FROM Programm WHERE ProgrammId = @p0", programmId))
        Dim ds As New DataSet()
        Job.GetNotifications(Bms, programmId, ds)

        ' One call handles both of the program's notifications, passing "Absturz" as the error
        ' text.
        Job.SendNotification(Bms, programmId, ds, "Absturz", jobId, JobType.StartJob)

        Dim text As String = File.ReadAllText(path)
        File.Delete(path)
        Assert.Contains("Betreff: Fehler in " & name, text)
        ' The expected layout is the message, a blank line, the heading "Fehlermeldung:" and then
        ' the error text, all joined by Environment.NewLine.
        Assert.Contains("Meldung: Job von " & name & Environment.NewLine & Environment.NewLine & "Fehlermeldung:" & Environment.NewLine & "Absturz", text)
        ' The mail notification is checked through its Outbox row, whose subject must have the
        ' placeholder replaced by the program name.
        Assert.Equal(1L, Db.Scalar("SELECT COUNT(*) FROM Outbox WHERE Recipient = @p0 AND Subject = @p1", path, "Mail " & name))
        ' Although two notifications were handled, exactly one event log entry with this prefix is
        ' expected for the call.
        Assert.Equal(1L, Db.Scalar("SELECT COUNT(*) FROM EventLogEntry WHERE EventDesc LIKE @p0", "Sending Notification (ProgrammId: " & programmId & ", JobId: " & jobId & ",%"))
        ' The starter counter rises by one for the whole call, not once per notification.
        Assert.Equal(1, Db.Scalar("SELECT StarterNotificationCount FROM Job WHERE JobId = @p0", jobId))
    End Sub

    <Fact>
    Public Sub SendNotificationThrowsOnAnUnknownTypeAndCountsNothing()
        Dim jobId As Integer
        ' Type id 9 matches no NotificationType value, so sending must fail with a message naming
        ' it, and the counter must stay 0.
        Dim programmId As Integer = NewNotification(9, Nothing, jobId)
        Dim ds As New DataSet()
        Job.GetNotifications(Bms, programmId, ds)
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Job.SendNotification(Bms, programmId, ds, "", jobId, JobType.StartJob))
        Assert.Equal("Der Benachrichtigungs-Typ 9 ist unbekannt", ex.Message)
        Assert.Equal(0, Db.Scalar("SELECT StarterNotificationCount FROM Job WHERE JobId = @p0", jobId))
    End Sub

    <Fact>
    Public Sub SetNextExecDateTimeMovesOnByWholeIntervalsAndSetsTheFlag()
        Dim jobId As Integer = Db.NewJob(Db.NewProgramm("Prog"), JobType.StartJob)
        ' A start date far in the past forces the calculation to step forward many intervals.
        Db.Scalar("UPDATE Job SET NextStartDate = '2020-01-01 00:00:00' WHERE JobId = @p0", jobId)

        Job.SetNextExecDateTime(Db.Dsn, jobId)
        ' The new date must fall within the next 15 minutes and lie a whole number of 15-minute
        ' steps after the old one, so it is advanced by intervals rather than reset to the current
        ' time.
        Assert.Equal(1L, Db.Scalar("SELECT NextStartDate > NOW() AND NextStartDate <= NOW() + INTERVAL 15 MINUTE " &
                                   "AND MOD(TIMESTAMPDIFF(MINUTE, '2020-01-01', NextStartDate), 15) = 0 AND IsNextStartDateCalculated FROM Job WHERE JobId = @p0", jobId))

        ' Passing True leaves IsNextStartDateCalculated False, as the assertion below expects.
        Job.SetNextStartDateCalculated(Db.Dsn, jobId, True)
        Assert.Equal(False, Db.Scalar("SELECT IsNextStartDateCalculated FROM Job WHERE JobId = @p0", jobId))
    End Sub

    <Fact>
    Public Sub SetNotificationCounterCountsPerJobTypeAndResets()
        Dim jobId As Integer = Db.NewJob(Db.NewProgramm("Prog"), JobType.WatchJob)
        Job.SetNotificationCounter(Db.Dsn, jobId, JobType.WatchJob, False)
        Job.SetNotificationCounter(Db.Dsn, jobId, JobType.WatchJob, False)
        ' Two calls with reset False raise only the watcher counter, giving "2 0".
        Assert.Equal("2 0", CStr(Db.Scalar("SELECT CONCAT(WatcherNotificationCount, ' ', StarterNotificationCount) FROM Job WHERE JobId = @p0", jobId)))
        ' With reset True the counter is set back to 0 instead of being incremented.
        Job.SetNotificationCounter(Db.Dsn, jobId, JobType.WatchJob, True)
        Assert.Equal(0, Db.Scalar("SELECT WatcherNotificationCount FROM Job WHERE JobId = @p0", jobId))
    End Sub

    <Fact>
    Public Sub GetFailedExecJobsReturnsUnendedRunsOfAProgramNoLongerRunning()
        Dim programmId As Integer = Db.NewProgramm("Prog")
        Dim unended As Integer = Db.NewJob(programmId, JobType.WatchJob)
        Dim ended As Integer = Db.NewJob(programmId, JobType.WatchJob)
        ' Both runs started an hour ago; the ended job's LastEnd is now, while the other's LastEnd
        ' lies two hours back, before its start, so that run has not ended.
        Db.Scalar("UPDATE Job SET LastStart = NOW() - INTERVAL 1 HOUR, LastEnd = IF(JobId = @p1, NOW(), NOW() - INTERVAL 2 HOUR) WHERE ProgrammId = @p0", programmId, ended)

        Dim ds As New DataSet()
        Job.GetFailedExecJobs(Bms, programmId, ds)
        Assert.Equal({unended}, Db.JobIds(ds))

        ' Once the program is flagged as running, its unended runs are no longer reported as
        ' failed.
        Job.SetIsRunning(Db.Dsn, programmId, True)
        ds = New DataSet()
        Job.GetFailedExecJobs(Bms, programmId, ds)
        Assert.Empty(ds.Tables(0).Rows)
    End Sub

    <Fact>
    Public Sub GetFailedStartJobsReturnsStartJobsNotStartedWithinMaxStartDuration()
        Dim programmId As Integer = Db.NewProgramm("Prog")
        Dim late As Integer = Db.NewJob(programmId, JobType.StartJob)
        Dim waiting As Integer = Db.NewJob(programmId, JobType.StartJob)
        Dim started As Integer = Db.NewJob(programmId, JobType.StartJob)
        Dim watch As Integer = Db.NewJob(programmId, JobType.WatchJob)
        ' Late was due 30 minutes ago and never started, waiting was due only 5 minutes ago, and
        ' started began 20 minutes ago, after its due time; the watch job is excluded by its type.
        Db.Scalar("UPDATE Job SET NextStartDate = NOW() - INTERVAL IF(JobId = @p1, 5, 30) MINUTE, " &
                  "LastStart = IF(JobId = @p2, NOW() - INTERVAL 20 MINUTE, NULL) WHERE ProgrammId = @p0", programmId, waiting, started)

        Dim ds As New DataSet()
        Job.GetFailedStartJobs(Bms, programmId, ds)
        Assert.Equal({late}, Db.JobIds(ds))
    End Sub

    <Fact>
    Public Sub SetJobLastRunRecordsStartAndEnd()
        Dim jobId As Integer = Db.NewJob(Db.NewProgramm("Prog"), JobType.StartJob)
        Job.SetJobLastRun(Db.Dsn, jobId, Common.Common.LastRun.Start)
        ' Start stamps LastStart with the current time and leaves LastEnd null.
        Assert.Equal(1L, Db.Scalar("SELECT LastStart >= NOW() - INTERVAL 1 MINUTE AND LastEnd IS NULL FROM Job WHERE JobId = @p0", jobId))
        Job.SetJobLastRun(Db.Dsn, jobId, Common.Common.LastRun.End)
        Assert.Equal(1L, Db.Scalar("SELECT LastEnd >= LastStart FROM Job WHERE JobId = @p0", jobId))
    End Sub

    <Fact>
    Public Sub CheckIsRunningReadsWhatSetIsRunningStored()
        Dim programmId As Integer = Db.NewProgramm("Prog")
        Job.SetIsRunning(Db.Dsn, programmId, True)
        Assert.Equal(True, Job.CheckIsRunning(Db.Dsn, programmId))
        Job.SetIsRunning(Db.Dsn, programmId, False)
        Assert.Equal(False, Job.CheckIsRunning(Db.Dsn, programmId))
        ' An unknown program id yields DBNull rather than False or an exception.
        Assert.Equal(DBNull.Value, Job.CheckIsRunning(Db.Dsn, -1))
    End Sub

    <Fact>
    Public Sub GetStartParameterReadsTheValueOrLeavesTheCallers()
        Dim jobId As Integer = Db.NewJob(Db.NewProgramm("Prog"), JobType.StartJob)
        Db.Scalar("INSERT INTO StartParameter (JobId, StartParameterTypId, ParameterValue) VALUES (@p0, @p1, '/opt/run.sh')", jobId, CInt(Common.Common.StartParameterType.FilePath))
        Dim value As String = "unchanged"
        ' Only a FilePath parameter exists, so asking for ServiceName leaves the ByRef value as it
        ' was.
        Job.GetStartParameter(Db.Dsn, jobId, Common.Common.StartParameterType.ServiceName, value)
        Assert.Equal("unchanged", value)
        Job.GetStartParameter(Db.Dsn, jobId, Common.Common.StartParameterType.FilePath, value)
        Assert.Equal("/opt/run.sh", value)
    End Sub

    <Fact>
    Public Sub LoadJobsLoadsTheJobsOfOneType()
        Dim programmId As Integer = Db.NewProgramm("Prog")
        Dim startJob As Integer = Db.NewJob(programmId, JobType.StartJob)
        Dim watchJob As Integer = Db.NewJob(programmId, JobType.WatchJob)
        Dim ds As New DataSet()
        ' LoadJobs is not limited to one program, so the checks use Contains because jobs from
        ' other tests may also be loaded.
        Job.LoadJobs(Bms, JobType.StartJob, ds)
        Assert.Contains(startJob, Db.JobIds(ds))
        Assert.DoesNotContain(watchJob, Db.JobIds(ds))
    End Sub

End Class
