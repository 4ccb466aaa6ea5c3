' Static data-access helpers for job scheduling, built on ADO.NET stored-procedure calls. Each
' method opens its own SqlConnection from a connection string, either passed in or taken from
' Common.DSN, and runs exactly one procedure. On success it closes the connection; on any
' exception it closes the connection if it is open and rethrows. Read methods fill a DataSet the
' caller supplies, write methods use ExecuteNonQuery, and CheckIsRunning returns an output
' parameter. SendNotification dispatches notification rows to a file or to mail, logs them and
' then updates the job's notification counter, while SetNextExecDateTime chains into
' SetNextStartDateCalculated.
Imports System 
Imports System.Data 
Imports System.IO 
Imports System.Data.SqlClient 
Imports System.Data.SqlDbType 
Imports System.Diagnostics 

Public Class Job

#Region "Methods (13) "

    ' Methods (13) 


    Public Shared Sub SendNotification(ByVal common As Common.Common, ByVal programmId As Integer, ByVal ds As DataSet, ByVal errorMessage As String, ByVal jobId As Integer, ByVal jobType As Common.Common.JobType)
        Dim notiRow As DataRow
        Dim message As String
        ' Collects each row's final message text so that one log entry covers every notification
        ' sent in this call.
        Dim sentMessages As String = ""
        Dim recipient As String
        Dim subject As String

        Try
            ' A DataSet with no tables skips sending, logging and the counter update. A table with
            ' zero rows still writes a log entry with an empty message list and still updates the
            ' counter.
            If ds.Tables.Count > 0 Then

                For Each notiRow In ds.Tables(0).Rows
                    ' The ##PROG_NAME## placeholder in the title is replaced with the row's
                    ' ProgrammName column.
                    subject = notiRow("Titel").ToString().Replace("##PROG_NAME##", notiRow("ProgrammName"))
                    message = notiRow("Meldung").ToString()
                    ' When IsMitFehlerText is true, the caller's errorMessage is appended under a
                    ' "Fehlermeldung:" heading. This happens before the placeholder replacement
                    ' below, so a ##PROG_NAME## inside errorMessage is also replaced.
                    If CType(notiRow("IsMitFehlerText"), Boolean) Then
                        message = message & Environment.NewLine & Environment.NewLine & "Fehlermeldung:" & Environment.NewLine & errorMessage
                    End If
                    message = message.Replace("##PROG_NAME##", notiRow("ProgrammName"))
                    ' The two trailing newlines separate the messages once they are concatenated
                    ' into sentMessages.
                    message &= Environment.NewLine & Environment.NewLine
                    recipient = CType(notiRow("eMail"), String)

                    ' BenachrichtigungTypId selects the channel. File rows use NotiParamValue as
                    ' the target path, and Mail rows use the eMail column as recipient.
                    Select Case CType(notiRow("BenachrichtigungTypId"), Integer)
                        Case Global.Common.Common.NotificationType.File
                            SendToFile(CType(notiRow("NotiParamValue"), String), subject, message)
                        Case Global.Common.Common.NotificationType.Mail
                            ' Mail senden
                            common.SendMail(recipient, subject, message)
                        Case Else
                            ' An unknown type stops the loop. Rows processed earlier have already
                            ' been delivered, but no log entry is written and the counter is not
                            ' updated.
                            Throw New Exception("Der Benachrichtigungs-Typ " & notiRow("BenachrichtigungTypId") & " ist unbekannt")
                    End Select
                    sentMessages &= message
                Next

                ' Log the messages of all rows that have been sent
                common.Log("BMS Service", "Sending Notification (ProgrammId: " & programmId.ToString() & ", JobId: " & jobId.ToString() & ", Message: " & sentMessages & ") on " & Date.Now.ToString("G"), EventLogEntryType.Information)

                ' Reached only after every row has been dispatched without an exception. The
                ' counter is called with resetCounter False for this job and job type.
                SetNotificationCounter(common.DSN, jobId, jobType, False)
            End If
        Catch ex As Exception
            ' The exception goes back to the caller unchanged in type, so a failure in one channel
            ' aborts the whole notification run.
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' FileMode.Append opens the file, or creates it if it does not exist, and each call adds one
    ''' block: date, subject, message and a separator line.
    ''' </summary>
    Public Shared Function SendToFile(ByVal filePath As String, ByVal subject As String, ByVal message As String)
        Dim logFile As FileStream = Nothing
        Try
            logFile = New FileStream(filePath, FileMode.Append, FileAccess.Write)
            Dim errFileMgr As New StreamWriter(logFile)

            ' Keeps the block at the current end of the file, after anything written earlier.
            errFileMgr.BaseStream.Seek(0, SeekOrigin.End)
            errFileMgr.WriteLine("Datum:   " & Date.Now)
            errFileMgr.WriteLine("Betreff: " & subject)
            errFileMgr.WriteLine("Meldung: " & message)
            errFileMgr.WriteLine("-------------------------------------------")
            ' Closing the writer flushes its buffered text and also closes the underlying
            ' FileStream.
            errFileMgr.Close()

        Catch ex As Exception
            ' A failed write leaves the file open, so it is closed here.
            If logFile IsNot Nothing Then logFile.Close()
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Runs SetNextStartDate for the job, then marks the start date as calculated by calling
    ''' SetNextStartDateCalculated with resetFlag False. The order matters: the flag is only set
    ''' once the new date has been written.
    ''' </summary>
    Public Shared Function SetNextExecDateTime(ByVal dsn As String, ByVal jobId As Integer)
        Dim SqlCon As New SqlConnection(dsn)
        Dim SqlCmd As SqlCommand

        Try
            SqlCmd = New SqlCommand
            ' **********************************************************************
            '  Parameterliste einer DB gespeicherten Prozedur aufbauen und SP starten
            ' **********************************************************************
            ' Verbindung zur Datenbank aufbauen
            SqlCon.Open()

            ' Commandos auf die Datenbank absetzen:
            SqlCmd.CommandType = CommandType.StoredProcedure
            SqlCmd.Connection = SqlCon
            SqlCmd.CommandText = "SetNextStartDate"
            SqlCmd.Parameters.Add(New SqlParameter("@JobId", jobId))
            SqlCmd.ExecuteNonQuery()

            ' Closed before the follow-up call, which opens a second connection of its own, so
            ' only one connection is held at a time.
            SqlCon.Close()

            ' set flag start date calculated
            SetNextStartDateCalculated(dsn, jobId, False)


        Catch ex As Exception
            ' Verbindung zur DB beenden
            If (SqlCon.State = ConnectionState.Open) Then SqlCon.Close()
            ' The State check closes the connection only if Open succeeded; the exception is then
            ' passed on to the caller. An exception from the follow-up call arrives here after the
            ' connection is already closed.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Passes the job and the resetFlag value to the procedure of the same name;
    ''' SetNextExecDateTime calls it with False.
    ''' </summary>
    Public Shared Function SetNextStartDateCalculated(ByVal dsn As String, ByVal jobId As Integer, ByVal resetFlag As Boolean)
        Dim SqlCon As New SqlConnection(dsn)
        Dim SqlCmd As SqlCommand

        Try
            SqlCmd = New SqlCommand
            ' **********************************************************************
            '  Parameterliste einer DB gespeicherten Prozedur aufbauen und SP starten
            ' **********************************************************************
            ' Verbindung zur Datenbank aufbauen
            SqlCon.Open()

            ' Commandos auf die Datenbank absetzen:
            SqlCmd.CommandType = CommandType.StoredProcedure
            SqlCmd.Connection = SqlCon
            SqlCmd.CommandText = "SetNextStartDateCalculated"
            SqlCmd.Parameters.Add(New SqlParameter("@JobId", jobId))
            SqlCmd.Parameters.Add(New SqlParameter("@ResetFlag", resetFlag))
            SqlCmd.ExecuteNonQuery()

            SqlCon.Close()

        Catch ex As Exception
            ' Verbindung zur DB beenden
            If (SqlCon.State = ConnectionState.Open) Then SqlCon.Close()
            Throw ex
        End Try
    End Function

    Public Shared Function SetNotificationCounter(ByVal dsn As String, ByVal jobId As Integer, ByVal jobTypId As Common.Common.JobType, ByVal resetCounter As Boolean)
        Dim SqlCon As New SqlConnection(dsn)
        Dim SqlCmd As SqlCommand

        Try
            SqlCmd = New SqlCommand
            ' **********************************************************************
            '  Parameterliste einer DB gespeicherten Prozedur aufbauen und SP starten
            ' **********************************************************************
            ' Verbindung zur Datenbank aufbauen
            SqlCon.Open()

            ' Commandos auf die Datenbank absetzen:
            SqlCmd.CommandType = CommandType.StoredProcedure
            SqlCmd.Connection = SqlCon
            SqlCmd.CommandText = "SetNotificationCounter"
            SqlCmd.Parameters.Add(New SqlParameter("@JobId", jobId))
            SqlCmd.Parameters.Add(New SqlParameter("@JobTypId", jobTypId))
            SqlCmd.Parameters.Add(New SqlParameter("@Reset", resetCounter))
            SqlCmd.ExecuteNonQuery()

            SqlCon.Close()

        Catch ex As Exception
            ' Verbindung zur DB beenden
            If (SqlCon.State = ConnectionState.Open) Then SqlCon.Close()
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Fill adds the procedure's result to the DataSet the caller passes in, so an instance must be
    ''' supplied. Tables already in it are kept.
    ''' </summary>
    Public Shared Function GetNotifications(ByVal common As Common.Common, ByVal programmId As Integer, ByRef notifications As DataSet)
        Dim SqlCon As New SqlConnection(common.DSN)
        Dim SqlCmd As SqlCommand
        Dim da As SqlDataAdapter

        Try
            SqlCmd = New SqlCommand
            da = New SqlDataAdapter

            ' **********************************************************************
            '  Datenbank-Infos ermitteln
            ' **********************************************************************

            ' Verbindung zur Datenbank aufbauen
            SqlCon.Open()

            ' Commandos auf die Datenbank absetzen:
            SqlCmd.CommandType = CommandType.StoredProcedure
            SqlCmd.Connection = SqlCon
            SqlCmd.CommandText = "GetNotifications"
            SqlCmd.Parameters.Add(New SqlParameter("@ProgrammId", programmId))
            da.SelectCommand = SqlCmd

            da.Fill(notifications)
            SqlCon.Close()

        Catch ex As Exception
            ' Verbindung zur DB beenden
            If (SqlCon.State = ConnectionState.Open) Then SqlCon.Close()
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as GetNotifications, calling GetFailedExecutionJobs for the program.
    ''' </summary>
    Public Shared Function GetFailedExecJobs(ByVal common As Common.Common, ByVal programmId As Integer, ByRef failedExecjobs As DataSet)
        Dim SqlCon As New SqlConnection(common.DSN)
        Dim SqlCmd As SqlCommand
        Dim da As SqlDataAdapter

        Try
            SqlCmd = New SqlCommand
            da = New SqlDataAdapter

            ' Verbindung zur Datenbank aufbauen
            SqlCon.Open()

            ' Commandos auf die Datenbank absetzen:
            SqlCmd.CommandType = CommandType.StoredProcedure
            SqlCmd.Connection = SqlCon
            SqlCmd.CommandText = "GetFailedExecutionJobs"
            SqlCmd.Parameters.Add(New SqlParameter("@ProgrammId", programmId))
            da.SelectCommand = SqlCmd

            da.Fill(failedExecjobs)
            SqlCon.Close()

        Catch ex As Exception
            ' Verbindung zur DB beenden
            If (SqlCon.State = ConnectionState.Open) Then SqlCon.Close()
            Throw ex
        End Try
    End Function

    Public Shared Function GetFailedStartJobs(ByVal common As Common.Common, ByVal programmId As Integer, ByRef failedStartjobs As DataSet)
        Dim SqlCon As New SqlConnection(common.DSN)
        Dim SqlCmd As SqlCommand
        Dim sqlDa As SqlDataAdapter

        Try
            SqlCmd = New SqlCommand
            sqlDa = New SqlDataAdapter

            ' Verbindung zur Datenbank aufbauen
            SqlCon.Open()

            ' Commandos auf die Datenbank absetzen:
            SqlCmd.CommandType = CommandType.StoredProcedure
            SqlCmd.Connection = SqlCon
            SqlCmd.CommandText = "GetFailedStartJobs"
            SqlCmd.Parameters.Add(New SqlParameter("@ProgrammId", programmId))
            SqlCmd.Parameters.Add(New SqlParameter("@MaxStartDuration", common.MaximalStartDuration))
            sqlDa.SelectCommand = SqlCmd

            sqlDa.Fill(failedStartjobs)
            SqlCon.Close()

        Catch ex As Exception
            ' Verbindung zur DB beenden
            If (SqlCon.State = ConnectionState.Open) Then SqlCon.Close()
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Stores the LastRun enum value for the job. The bare Throw in the handler rethrows the caught
    ''' exception as it is.
    ''' </summary>
    Public Shared Sub SetJobLastRun(ByVal dsn As String, ByVal jobId As Integer, ByVal jobLastRun As Common.Common.LastRun)
        Dim SqlCon As New SqlConnection(dsn)
        Dim SqlCmd As SqlCommand

        Try
            SqlCmd = New SqlCommand
            ' **********************************************************************
            '  Parameterliste einer DB gespeicherten Prozedur aufbauen und SP starten
            ' **********************************************************************
            ' Verbindung zur Datenbank aufbauen
            SqlCon.Open()

            ' Commandos auf die Datenbank absetzen:
            SqlCmd.CommandType = CommandType.StoredProcedure
            SqlCmd.Connection = SqlCon
            SqlCmd.CommandText = "SetJobLastRun"
            SqlCmd.Parameters.Add(New SqlParameter("@JobId", jobId))
            SqlCmd.Parameters.Add(New SqlParameter("@LastRunType", jobLastRun))
            SqlCmd.ExecuteNonQuery()

            SqlCon.Close()

        Catch
            ' Verbindung zur DB beenden
            If (SqlCon.State = ConnectionState.Open) Then SqlCon.Close()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Keyed by programmId rather than by a job id, so the running flag applies at program level.
    ''' CheckIsRunning reads the same flag back.
    ''' </summary>
    Public Shared Sub SetIsRunning(ByVal dsn As String, ByVal programmId As Integer, ByVal isRunning As Boolean)
        Dim SqlCon As New SqlConnection(dsn)
        Dim SqlCmd As SqlCommand

        Try
            SqlCmd = New SqlCommand
            ' **********************************************************************
            '  Parameterliste einer DB gespeicherten Prozedur aufbauen und SP starten
            ' **********************************************************************
            ' Verbindung zur Datenbank aufbauen
            SqlCon.Open()

            ' Commandos auf die Datenbank absetzen:
            SqlCmd.CommandType = CommandType.StoredProcedure
            SqlCmd.Connection = SqlCon
            SqlCmd.CommandText = "SetJobIsRunning"
            SqlCmd.Parameters.Add(New SqlParameter("@ProgrammId", programmId))
            SqlCmd.Parameters.Add(New SqlParameter("@IsRunning", isRunning))
            SqlCmd.ExecuteNonQuery()

            SqlCon.Close()

        Catch
            ' Verbindung zur DB beenden
            If (SqlCon.State = ConnectionState.Open) Then SqlCon.Close()
            Throw
        End Try
    End Sub

    Public Shared Function CheckIsRunning(ByVal dsn As String, ByVal programmId As Integer)
        Dim SqlCon As New SqlConnection(dsn)
        Dim sqlCmd As SqlCommand
        Dim isRunning As SqlParameter

        Dim returnValue As Object
        Try
            sqlCmd = New SqlCommand
            ' **********************************************************************
            '  Parameterliste einer DB gespeicherten Prozedur aufbauen und SP starten
            ' **********************************************************************
            ' Verbindung zur Datenbank aufbauen
            SqlCon.Open()

            ' Commandos auf die Datenbank absetzen:
            sqlCmd.CommandType = CommandType.StoredProcedure
            sqlCmd.Connection = SqlCon
            sqlCmd.CommandText = "CheckIsRunning"

            sqlCmd.Parameters.Add(New SqlParameter("@ProgrammId", programmId))
            isRunning = sqlCmd.Parameters.Add("@IsRunning", sqlDbType.Bit)
            ' Output direction makes ADO.NET copy the procedure's value into this parameter once
            ' ExecuteNonQuery completes.
            isRunning.Direction = ParameterDirection.Output

            sqlCmd.ExecuteNonQuery()

            SqlCon.Close()

            ' The output value stays on the parameter object after the connection is closed, so it
            ' can be read here.
            returnValue = isRunning.Value

        Catch
            ' Verbindung zur DB beenden
            If (SqlCon.State = ConnectionState.Open) Then SqlCon.Close()
            Throw
        End Try
        ' Only reached when no exception occurred; on failure the exception propagates instead.
        Return returnValue
    End Function

    ''' <summary>
    ''' Writes the first column of the first row, as a string, into parameterValue. If the procedure
    ''' returns no table or no rows, parameterValue keeps whatever value the caller passed in.
    ''' </summary>
    Public Shared Sub GetStartParameter(ByVal dsn As String, ByVal jobId As Integer, ByVal startParameterType As Common.Common.StartParameterType, ByRef parameterValue As String)
        Dim SqlCon As New SqlConnection(dsn)
        Dim SqlCmd As SqlCommand
        Dim da As SqlDataAdapter
        Dim ds As DataSet

        Try
            SqlCmd = New SqlCommand
            da = New SqlDataAdapter
            ds = New DataSet

            ' Verbindung zur Datenbank aufbauen
            SqlCon.Open()

            ' Commandos auf die Datenbank absetzen:
            SqlCmd.CommandType = CommandType.StoredProcedure
            SqlCmd.Connection = SqlCon
            SqlCmd.CommandText = "GetStartParameter"
            SqlCmd.Parameters.Add(New SqlParameter("@JobId", jobId))
            SqlCmd.Parameters.Add(New SqlParameter("@StartParameterTypId", startParameterType))
            da.SelectCommand = SqlCmd
            da.Fill(ds)

            SqlCon.Close()

            ' Both checks guard Rows(0). For example, a result with one table and zero rows leaves
            ' parameterValue untouched instead of raising an index error.
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    parameterValue = CStr(ds.Tables(0).Rows(0).Item(0))
                End If
            End If

        Catch ex As Exception
            ' Verbindung zur DB beenden
            If (SqlCon.State = ConnectionState.Open) Then SqlCon.Close()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' ds is passed ByVal, but DataSet is a reference type, so Fill adds the GetJobs result to the
    ''' caller's own instance.
    ''' </summary>
    Public Shared Sub LoadJobs(ByVal common As Common.Common, ByVal jobType As Common.Common.JobType, ByVal ds As DataSet)
        Dim SqlCon As New SqlConnection(common.DSN)
        Dim sqlCmd As SqlCommand
        Dim sqlDA As SqlDataAdapter

        Try
            sqlCmd = New SqlCommand
            sqlDA = New SqlDataAdapter

            ' Verbindung zur Datenbank aufbauen
            SqlCon.Open()

            ' Commandos auf die Datenbank absetzen:
            sqlCmd.CommandType = CommandType.StoredProcedure
            sqlCmd.Connection = SqlCon
            sqlCmd.CommandText = "GetJobs"
            sqlCmd.Parameters.Add(New SqlParameter("@JobTypId", jobType))
            sqlDA.SelectCommand = sqlCmd
            sqlDA.Fill(ds)

            SqlCon.Close()
        Catch ex As Exception
            'Verbindung zur Datenbank beenden
            If (SqlCon.State = ConnectionState.Open) Then SqlCon.Close()
            Throw ex
        End Try
    End Sub

#End Region

End Class
