Imports System.Data
Imports MySqlConnector

' The tests' own rows and checks, in plain SQL against the database that the shipped DSN names.
' The tests share that database and the event log's file, so they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Module Db
    Public ReadOnly Dsn As String = New Common.Common().DSN

    ' Runs sql with values as @p0, @p1, ... and returns the first column of the first row.
    Public Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using connection As New MySqlConnection(Dsn)
            connection.Open()
            Using command As New MySqlCommand(sql, connection)
                For i As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Function NewProgramm(ByVal name As String) As Integer
        Return CInt(Scalar("INSERT INTO Programm (ProgrammName) VALUES (@p0); SELECT LAST_INSERT_ID()", name))
    End Function

    ' A job with an interval of 15 minutes and no next start date.
    Public Function NewJob(ByVal programmId As Integer, ByVal jobType As Common.Common.JobType) As Integer
        Return CInt(Scalar("INSERT INTO Job (ProgrammId, JobName, JobTypId, Intervall) VALUES (@p0, 'Job', @p1, 15); SELECT LAST_INSERT_ID()", programmId, CInt(jobType)))
    End Function

    Public Function JobIds(ByVal ds As DataSet) As Integer()
        Return ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("JobId"))).ToArray()
    End Function
End Module
