' Stand-in for System.Data.SqlClient: SQL Server can't be had here. Only the members that
' Common.vb and Job.vb call, each handing on to the MySqlConnector package, which does the
' work against MariaDB. The connection string is handed on as it is.
Imports MySqlConnector

Namespace System.Data.SqlClient

    Public Class SqlConnection
        Friend ReadOnly Inner As MySqlConnection

        Public Sub New(ByVal connectionString As String)
            Inner = New MySqlConnection(connectionString)
        End Sub

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public ReadOnly Property State() As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property
    End Class

    Public Class SqlCommand
        Friend ReadOnly Inner As New MySqlCommand()
        Private m_Connection As SqlConnection
        Private m_Parameters As SqlParameterCollection

        Public Property CommandType() As CommandType
            Get
                Return Inner.CommandType
            End Get
            Set(ByVal value As CommandType)
                Inner.CommandType = value
            End Set
        End Property

        Public Property CommandText() As String
            Get
                Return Inner.CommandText
            End Get
            Set(ByVal value As String)
                Inner.CommandText = value
            End Set
        End Property

        Public Property Connection() As SqlConnection
            Get
                Return m_Connection
            End Get
            Set(ByVal value As SqlConnection)
                m_Connection = value
                ' Assigning Nothing throws here because value.Inner is read, unlike SqlClient,
                ' where a command's Connection can be set to Nothing.
                Inner.Connection = value.Inner
            End Set
        End Property

        Public ReadOnly Property Parameters() As SqlParameterCollection
            Get
                If m_Parameters Is Nothing Then m_Parameters = New SqlParameterCollection(Inner.Parameters)
                Return m_Parameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function
    End Class

    Public Class SqlParameter
        Friend ReadOnly Inner As MySqlParameter

        Public Sub New(ByVal parameterName As String, ByVal value As Object)
            Inner = New MySqlParameter(parameterName, value)
        End Sub

        Public Property Direction() As ParameterDirection
            Get
                Return Inner.Direction
            End Get
            Set(ByVal value As ParameterDirection)
                Inner.Direction = value
            End Set
        End Property

        Public Property Value() As Object
            Get
                Return Inner.Value
            End Get
            Set(ByVal value As Object)
                Inner.Value = value
            End Set
        End Property
    End Class

    Public Class SqlParameterCollection
        Private ReadOnly m_Inner As MySqlParameterCollection

        Friend Sub New(ByVal inner As MySqlParameterCollection)
            m_Inner = inner
        End Sub

        Public Function Add(ByVal value As SqlParameter) As SqlParameter
            m_Inner.Add(value.Inner)
            Return value
        End Function

        ' The value's type comes from the stored procedure's declaration of the parameter.
        Public Function Add(ByVal parameterName As String, ByVal sqlDbType As SqlDbType) As SqlParameter
            ' The sqlDbType argument is ignored and the parameter starts with no value. In
            ' SqlClient, the parameter would take that SqlDbType.
            Return Add(New SqlParameter(parameterName, Nothing))
        End Function
    End Class

    Public Class SqlDataAdapter
        Public Property SelectCommand() As SqlCommand

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Return New MySqlDataAdapter(SelectCommand.Inner).Fill(dataSet)
        End Function
    End Class

End Namespace
