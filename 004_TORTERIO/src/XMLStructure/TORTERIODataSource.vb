Imports System.Data.Common

Namespace XMLStructure

    ''' <summary>
    ''' A database reached through ADO.NET. The subclass names the provider and the connection
    ''' string. The one connection is created on first use, opened by the first call that needs it
    ''' and stays open until CloseConnection. Commands run in the transaction passed in, or else in
    ''' the one opened by BeginTransaction. Failures are thrown; OpenConnection alone returns False
    ''' instead. Every failure is kept in LastError.
    ''' </summary>
    Public MustInherit Class TORTERIODataSource

        Private m_Connection As DbConnection = Nothing
        Private m_Transaction As DbTransaction = Nothing
        Private m_LastError As Exception = Nothing

        Protected MustOverride ReadOnly Property ProviderFactory As DbProviderFactory

        Protected Property ConnectionString As String

        Public ReadOnly Property Connection As DbConnection
            Get
                If m_Connection Is Nothing Then
                    m_Connection = ProviderFactory.CreateConnection()
                    m_Connection.ConnectionString = ConnectionString
                End If
                Return m_Connection
            End Get
        End Property

        Public ReadOnly Property LastError As Exception
            Get
                Return m_LastError
            End Get
        End Property

        ''' <summary>
        ''' True when the connection is open afterwards. On failure LastError holds the cause.
        ''' </summary>
        Public Function OpenConnection() As Boolean
            Try
                EnsureOpen()
                m_LastError = Nothing
                Return True
            Catch ex As Exception
                m_LastError = ex
                Return False
            End Try
        End Function

        Public Sub CloseConnection()
            If m_Connection IsNot Nothing Then m_Connection.Close()
        End Sub

        Private Sub EnsureOpen()
            If Connection.State <> ConnectionState.Open Then
                If Connection.State <> ConnectionState.Closed Then Connection.Close()
                Connection.Open()
            End If
        End Sub

        Public Sub BeginTransaction()
            EnsureOpen()
            m_Transaction = Connection.BeginTransaction()
        End Sub

        Public Sub CommitTransaction()
            If m_Transaction IsNot Nothing Then
                m_Transaction.Commit()
                m_Transaction.Dispose()
                m_Transaction = Nothing
            End If
        End Sub

        Public Sub RollbackTransaction()
            If m_Transaction IsNot Nothing Then
                m_Transaction.Rollback()
                m_Transaction.Dispose()
                m_Transaction = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Nothing is sent as DBNull.
        ''' </summary>
        Public Function GetNewParameter(name As String, value As Object) As DbParameter
            Dim p As DbParameter = ProviderFactory.CreateParameter()
            p.ParameterName = name
            p.Value = If(value, DBNull.Value)
            Return p
        End Function

        Public Function RunQuery(sql As String, ParamArray params() As DbParameter) As DataTable
            Return Fill(NewCommand(sql, CommandType.Text, Nothing, params))
        End Function

        Public Function RunQueryTimeOut(sql As String, timeOutSeconds As Integer, ParamArray params() As DbParameter) As DataTable
            Dim cmd = NewCommand(sql, CommandType.Text, Nothing, params)
            cmd.CommandTimeout = timeOutSeconds
            Return Fill(cmd)
        End Function

        ''' <summary>
        ''' Returns the number of rows affected.
        ''' </summary>
        Public Function ExcecuteNonQuery(sql As String, ParamArray params() As DbParameter) As Integer
            Return Execute(NewCommand(sql, CommandType.Text, Nothing, params), Function(c) c.ExecuteNonQuery())
        End Function

        ''' <summary>
        ''' First column of the first row; Nothing when there is no row.
        ''' </summary>
        Public Function GetValue(sql As String, ParamArray params() As DbParameter) As Object
            Return Execute(NewCommand(sql, CommandType.Text, Nothing, params), Function(c) c.ExecuteScalar())
        End Function

        Public Function ExcecuteProcedureQuery(procedure As String, ParamArray params() As DbParameter) As DataTable
            Return Fill(NewCommand(procedure, CommandType.StoredProcedure, Nothing, params))
        End Function

        Public Function ExcecuteProcedureSkalar(procedure As String, ParamArray params() As DbParameter) As Object
            Return ExcecuteProcedureSkalar(procedure, Nothing, params)
        End Function

        Public Function ExcecuteProcedureSkalar(procedure As String, transaction As DbTransaction, ParamArray params() As DbParameter) As Object
            Return Execute(NewCommand(procedure, CommandType.StoredProcedure, transaction, params), Function(c) c.ExecuteScalar())
        End Function

        Public Function ExcecuteProcedure(procedure As String, ParamArray params() As DbParameter) As Integer
            Return ExcecuteProcedure(procedure, Nothing, params)
        End Function

        Public Function ExcecuteProcedure(procedure As String, transaction As DbTransaction, ParamArray params() As DbParameter) As Integer
            Return Execute(NewCommand(procedure, CommandType.StoredProcedure, transaction, params), Function(c) c.ExecuteNonQuery())
        End Function

        Private Function NewCommand(text As String, type As CommandType, transaction As DbTransaction, params() As DbParameter) As DbCommand
            If transaction Is Nothing Then transaction = m_Transaction
            Dim cmd As DbCommand = ProviderFactory.CreateCommand()
            cmd.CommandText = text
            cmd.CommandType = type
            If transaction IsNot Nothing Then
                cmd.Connection = transaction.Connection
                cmd.Transaction = transaction
            Else
                cmd.Connection = Connection
            End If
            If params IsNot Nothing Then cmd.Parameters.AddRange(params)
            Return cmd
        End Function

        Private Function Fill(cmd As DbCommand) As DataTable
            Return Execute(cmd, Function(c)
                                    Dim dt As New DataTable
                                    Using da As DbDataAdapter = ProviderFactory.CreateDataAdapter()
                                        da.SelectCommand = c
                                        da.Fill(dt)
                                    End Using
                                    Return dt
                                End Function)
        End Function

        Private Function Execute(Of T)(cmd As DbCommand, run As Func(Of DbCommand, T)) As T
            Try
                If cmd.Transaction Is Nothing Then EnsureOpen()
                m_LastError = Nothing
                Return run(cmd)
            Catch ex As Exception
                m_LastError = ex
                Throw
            Finally
                cmd.Dispose()
            End Try
        End Function

    End Class

End Namespace
