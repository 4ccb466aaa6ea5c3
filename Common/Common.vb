' Holds the service's shared configuration and its logging and mail helpers. The constructor reads
' an encrypted connection string from bms_conn.cfg and then loads numeric, logging, mail and
' notification settings from bms_settings.xml in the application's base directory. Once built, an
' instance exposes those values through read-only properties. The Log overloads funnel into one
' method that writes either to the Windows event log or to a database procedure. SendMail hands
' the configured mail settings to a database procedure, so both Log to the database and SendMail
' depend on the connection string being loaded first.
Imports System
Imports ZpCryptography
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Diagnostics

Public Class Common
#Region " Public Constants "
    Public Const SERVICE_DISPLAY_NAME As String = "BMS Service"
    Public Const DLL_DISPLAY_NAME As String = "BMS DLL Library"
#End Region

#Region " Private Variables "
    ''' <summary>
    ''' Key passed to DsnCrypto.Decrypt to turn the first line of bms_conn.cfg into the connection
    ''' string.
    ''' </summary>
    Private Const DSN_DECRYPT_PASSWORD As String = "<DSN_DECRYPT_PASSWORD>"
    Private m_DSN As String

    Private m_StartJobInterval As Integer
    Private m_WatchJobInterval As Integer
    Private m_MaximalStartDuration As Integer
    Private m_EventLogName As String
    ''' <summary>
    ''' Chosen default destination for the Log overloads that take no explicit target.
    ''' </summary>
    Private m_LogTarget As LogTarget

    Private m_MailServer As String
    Private m_MailFrom As String
    Private m_MailServerAuthMethod As MailServerAuthMethod
    Private m_MailServerAuthUser As String
    Private m_MailServerAuthPassword As String

    Private m_MaxStarterNotifications As Integer
    Private m_MaxWatcherNotifications As Integer
#End Region

#Region " Public Constructors "
    ' Retrieves the settings for this class from the settings file
    Public Sub New()
        ' Any failure here, such as a missing file, a failed decryption or a bad setting,
        ' propagates, so no instance is created with partial configuration.
        Try
            Dim srReader As StreamReader
            srReader = File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "bms_conn.cfg")
            ' Only the first line of the file is read; anything after it is ignored.
            Dim line As String = srReader.ReadLine
            srReader.Close()

            ' The connection string is set before LoadSettings runs, so a settings failure still
            ' leaves this step completed but rethrows out of the constructor.
            m_DSN = DsnCrypto.Decrypt(line, DSN_DECRYPT_PASSWORD)
            LoadSettings()
        Catch e As Exception
            Throw e
        End Try
    End Sub

    ' Load Settings from settings file
    Private Sub LoadSettings()
        ' A missing XML node makes SelectSingleNode return Nothing, so reading InnerText throws,
        ' and the error is rethrown to the constructor.
        Try
            Dim document As New Xml.XmlDocument()
            document.Load(AppDomain.CurrentDomain.BaseDirectory & "bms_settings.xml")

            ' load config settings
            m_MaximalStartDuration = CType(document.SelectSingleNode("/root/config/MaximumStartDuration").InnerText, Integer)
            ' The setting is in minutes and may be fractional; it is stored in milliseconds, e.g.
            ' 2.5 becomes 2.5 * 1000 * 60 = 150000.
            m_StartJobInterval = CType(document.SelectSingleNode("/root/config/StartJobInterval").InnerText, Double) * 1000 * 60
            m_WatchJobInterval = CType(document.SelectSingleNode("/root/config/WatchJobInterval").InnerText, Double) * 1000 * 60
            m_EventLogName = document.SelectSingleNode("/root/config/EventLogName").InnerText
            ' The text is read as a number: 1 selects the system event log and 2 the database. Any
            ' other number matches no case in Log, so nothing is written.
            m_LogTarget = CType(document.SelectSingleNode("/root/config/LogTarget").InnerText, Integer)


            ' load mail settings
            m_MailServer = document.SelectSingleNode("/root/config/MailServer").InnerText
            m_MailFrom = document.SelectSingleNode("/root/config/MailFrom").InnerText
            ' Numeric text mapped onto MailServerAuthMethod: 0 is anonymous and 1 is basic.
            m_MailServerAuthMethod = CType(document.SelectSingleNode("/root/config/MailServerAuth/Method").InnerText, Integer)
            m_MailServerAuthUser = document.SelectSingleNode("/root/config/MailServerAuth/UserName").InnerText
            m_MailServerAuthPassword = document.SelectSingleNode("/root/config/MailServerAuth/Password").InnerText

            ' load Notifications
            m_MaxStarterNotifications = CType(document.SelectSingleNode("/root/config/MaxStarterNotifications").InnerText, Integer)
            m_MaxWatcherNotifications = CType(document.SelectSingleNode("/root/config/MaxWatcherNotifications").InnerText, Integer)
        Catch e As Exception
            Throw e
        End Try
    End Sub
#End Region

#Region " Public Methods "
    Public Sub Log(ByVal source As String, ByVal message As String)
        Try
            ' Plain messages are logged as Information to the configured target.
            Me.Log(source, message, EventLogEntryType.Information)
        Catch ex As Exception
            Me.Log(SERVICE_DISPLAY_NAME, "Catastrophical error while writing to EventLog " & m_LogTarget.ToString() & Environment.NewLine & ex.Message & Environment.NewLine & ex.StackTrace, EventLogEntryType.Error, LogTarget.SystemEventLog)
        End Try
    End Sub
    Public Sub Log(ByVal ex As Exception)
        Try
            ' Exceptions are logged as Error, using the exception's Source as the entry source.
            Me.Log(ex.Source, ex.Message, EventLogEntryType.Error)
        Catch e2 As Exception
            Me.Log(SERVICE_DISPLAY_NAME, "Catastrophical error while writing to EventLog " & m_LogTarget.ToString() & Environment.NewLine & e2.Message & Environment.NewLine & e2.StackTrace, EventLogEntryType.Error, LogTarget.SystemEventLog)
        End Try
    End Sub
    Public Sub Log(ByVal source As String, ByVal message As String, ByVal eventLogType As EventLogEntryType)
        Try
            Me.Log(source, message, eventLogType, m_LogTarget)
        Catch ex As Exception
            Me.Log(SERVICE_DISPLAY_NAME, "Catastrophical error while writing to EventLog " & m_LogTarget.ToString() & Environment.NewLine & ex.Message & Environment.NewLine & ex.StackTrace, EventLogEntryType.Error, LogTarget.SystemEventLog)
        End Try
    End Sub

    ' Create Event Log Entry
    Public Sub Log(ByVal source As String, ByVal message As String, ByVal eventLogType As EventLogEntryType, ByVal target As LogTarget)
        Dim sqlConn As SqlConnection = Nothing
        Try
            ' Every overload ends here, and this method handles its own failures.
            Select Case target
                Case LogTarget.SystemEventLog
                    ' If the configured name is not yet registered, it is created as both the
                    ' source and the log name. The source argument is not used on this path.
                    If Not (EventLog.SourceExists(m_EventLogName)) Then
                        EventLog.CreateEventSource(m_EventLogName, m_EventLogName)
                    End If
                    EventLog.WriteEntry(m_EventLogName, message, eventLogType)
                Case LogTarget.Database
                    sqlConn = New SqlConnection(m_DSN)
                    Dim sqlComm As SqlCommand = New SqlCommand()

                    sqlConn.Open()
                    sqlComm.CommandType = CommandType.StoredProcedure
                    sqlComm.Connection = sqlConn
                    sqlComm.CommandText = "CreateEventLogEntry"

                    ' EventLogEntryType is sent as its numeric value, e.g. Information is 4 and
                    ' Error is 1.
                    sqlComm.Parameters.Add(New SqlParameter("@TypeId", CInt(eventLogType)))
                    sqlComm.Parameters.Add(New SqlParameter("@Source", source))
                    sqlComm.Parameters.Add(New SqlParameter("@Computer", Environment.MachineName))
                    sqlComm.Parameters.Add(New SqlParameter("@EventDesc", message))
                    sqlComm.ExecuteNonQuery()
                    sqlConn.Close()
            End Select
        Catch ex As Exception
            ' The connection is closed before the fallback writes, so a failed database write does
            ' not keep it open.
            If sqlConn IsNot Nothing AndAlso sqlConn.State = ConnectionState.Open Then sqlConn.Close()
            ' if an exception occurs when writing to the database, always try to log it in the systems eventlog
            If target <> LogTarget.SystemEventLog Then
                Me.Log(source, message, eventLogType, LogTarget.SystemEventLog)
                Me.Log(SERVICE_DISPLAY_NAME, ex.Message & Environment.NewLine & ex.StackTrace, EventLogEntryType.Error, LogTarget.SystemEventLog)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sends no mail itself. It passes server, sender, credentials, recipient, subject and body to
    ''' the SendMailMessage procedure and reads the result set it returns.
    ''' </summary>
    Public Function SendMail(ByVal receiver As String, ByVal subject As String, ByVal message As String)
        Dim sqlConn As SqlConnection = New SqlConnection(m_DSN)
        Dim sqlAdap As SqlDataAdapter
        Dim sqlDs As DataSet
        Dim sqlComm As SqlCommand

        Try
            sqlComm = New SqlCommand()
            sqlAdap = New SqlDataAdapter()
            sqlDs = New DataSet()

            sqlConn.Open()

            sqlComm.CommandType = CommandType.StoredProcedure
            sqlComm.Connection = sqlConn
            sqlComm.CommandText = "SendMailMessage"

            sqlComm.Parameters.Add(New SqlParameter("@MailServer", m_MailServer))
            sqlComm.Parameters.Add(New SqlParameter("@From", m_MailFrom))
            ' The enum name, such as cdoBasic, is passed rather than its number.
            sqlComm.Parameters.Add(New SqlParameter("@AuthMethod", m_MailServerAuthMethod.ToString))
            sqlComm.Parameters.Add(New SqlParameter("@Username", m_MailServerAuthUser))
            sqlComm.Parameters.Add(New SqlParameter("@Password", m_MailServerAuthPassword))
            sqlComm.Parameters.Add(New SqlParameter("@To", receiver))
            sqlComm.Parameters.Add(New SqlParameter("@Subject", subject))
            sqlComm.Parameters.Add(New SqlParameter("@Body", message))

            sqlAdap.SelectCommand = sqlComm

            sqlAdap.Fill(sqlDs)
            sqlConn.Close()

            ' Any returned row signals failure. The first three columns of the first row are
            ' joined into the exception message, so that row must have at least three columns.
            If sqlDs.Tables.Count() > 0 AndAlso sqlDs.Tables(0).Rows.Count() > 0 Then
                Throw New Exception("Mail konnte nicht versendet werden. " & sqlDs.Tables(0).Rows(0)(0).ToString & " " & sqlDs.Tables(0).Rows(0)(1).ToString & " " & sqlDs.Tables(0).Rows(0)(2).ToString)
            End If
        Catch ex As Exception
            ' The connection is closed before the exception is rethrown to the caller.
            If (sqlConn.State = ConnectionState.Open) Then
                sqlConn.Close()
            End If
            Throw ex
        End Try

    End Function
#End Region

#Region " Enums "
    ''' <summary>
    ''' Ways a job can be launched: a program, a Windows service or a SQL query.
    ''' </summary>
    Public Enum JobStartType
        Executable = 1
        WindowsService = 2
        SqlQuery = 3
    End Enum
    Public Enum JobType
        WatchJob = 1
        StartJob = 2
    End Enum
    Public Enum JournalEntryType
        Information = 1
        Warning = 2
        [Error] = 3
    End Enum
    Public Enum LastRun
        Start = 1
        [End] = 2
    End Enum
    ''' <summary>
    ''' Numeric values match the LogTarget setting in bms_settings.xml.
    ''' </summary>
    Public Enum LogTarget
        SystemEventLog = 1
        Database = 2
    End Enum
    Public Enum NotificationType
        Mail = 1
        File = 2
    End Enum

    Public Enum MailServerAuthMethod
        cdoAnonymous = 0
        cdoBasic = 1
    End Enum

    Public Enum StartParameterType
        Username = 1
        Password = 2
        ServerName = 3
        FilePath = 4
        ServiceName = 5
        ConnectionString = 6
        SQLQuery = 7
    End Enum
#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Value is in milliseconds, already converted from the configured minutes.
    ''' </summary>
    Public ReadOnly Property StartJobInterval() As Integer
        Get
            Return m_StartJobInterval
        End Get
    End Property
    ''' <summary>
    ''' Value is in milliseconds, converted the same way as StartJobInterval.
    ''' </summary>
    Public ReadOnly Property WatchJobInterval() As Integer
        Get
            Return m_WatchJobInterval
        End Get
    End Property
    ''' <summary>
    ''' Returned exactly as read from the settings file, with no unit conversion applied here.
    ''' </summary>
    Public ReadOnly Property MaximalStartDuration() As Integer
        Get
            Return m_MaximalStartDuration
        End Get
    End Property
    Public ReadOnly Property DSN() As String
        Get
            Return m_DSN
        End Get
    End Property
    Public ReadOnly Property EventLogName() As String
        Get
            Return m_EventLogName
        End Get
    End Property
    Public ReadOnly Property MailServer() As String
        Get
            Return m_MailServer
        End Get
    End Property
    Public ReadOnly Property MailFrom() As String
        Get
            Return m_MailFrom
        End Get
    End Property
    ''' <summary>
    ''' The stored integer is returned converted to a String.
    ''' </summary>
    Public ReadOnly Property MaxStarterNotifications() As String
        Get
            Return m_MaxStarterNotifications
        End Get
    End Property
    ''' <summary>
    ''' Like MaxStarterNotifications, the stored integer is returned as a String.
    ''' </summary>
    Public ReadOnly Property MaxWatcherNotifications() As String
        Get
            Return m_MaxWatcherNotifications
        End Get
    End Property

#End Region

End Class
