Imports System.Data
Imports DataAccess

' One pass of what a caller of the three parts does, printing each result. Start it with the
' database running: bash stubs/mariadb.sh dotnet run --project examples/Example
Module Program
    ''' <summary>
    ''' Main assumes the database is reachable; any failing call throws out of Main, and the
    ''' remaining jobs and the final Log call are skipped.
    ''' </summary>
    Sub Main()
        Dim settings As New EDKB05.Common.Settings()
        Console.WriteLine("SqlTimeout: " & settings.GetSqlTimeout() & " s")
        Console.WriteLine("Journal DSN: " & EDKB05.Common.Datenbank.GetDSN())

        Dim bms As New Common.Common()
        Console.WriteLine("Start job interval: " & bms.StartJobInterval & " ms")

        Dim jobs As New DataSet()
        Job.LoadJobs(bms, Common.Common.JobType.StartJob, jobs)
        Console.WriteLine("Start jobs: " & jobs.Tables(0).Rows.Count)
        For Each row As DataRow In jobs.Tables(0).Rows
            Dim jobId As Integer = CInt(row("JobId"))
            ' GetStartParameter leaves filePath unchanged when no parameter row exists, so an
            ' empty path in the output means the job has no FilePath parameter.
            Dim filePath As String = ""
            Job.GetStartParameter(bms.DSN, jobId, Common.Common.StartParameterType.FilePath, filePath)
            Console.WriteLine("Job " & jobId & " (" & row("JobName").ToString() & "): FilePath " & filePath)
            ' The start and end are recorded one after the other with no work in between, so both
            ' are set within moments of each other.
            Job.SetJobLastRun(bms.DSN, jobId, Common.Common.LastRun.Start)
            Job.SetJobLastRun(bms.DSN, jobId, Common.Common.LastRun.End)
            Console.WriteLine("  last start and end recorded")
            ' SetNextStartDate and the flag update run on two separate connections, so the new
            ' date can be stored even if setting the flag then fails.
            Job.SetNextExecDateTime(bms.DSN, jobId)
            Console.WriteLine("  next start date moved on")
            ' CheckIsRunning returns an Object, so this prints True or False, or an empty text
            ' when the output parameter comes back as DBNull.
            Console.WriteLine("  program " & row("ProgrammId").ToString() & " running: " & Job.CheckIsRunning(bms.DSN, CInt(row("ProgrammId"))).ToString())
        Next

        bms.Log("Example", "One pass of the example done")
        Console.WriteLine("Logged one line with Common.Log")
    End Sub
End Module
