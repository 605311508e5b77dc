' Runs SQL Server or OLE DB commands that are described by a DataRequest, behind one interface.
' DataBlock.GetDataHelper picks an IDataHelper implementation from a DataHelperType. The caller
' sets its ConnectionString and builds a DataRequest with command text, command type, parameters
' and an optional transaction flag, then passes it to one of the Execute methods. Each call opens
' its own connection, copies the request's parameters onto a provider command, runs it and
' releases the connection. ExecuteReader is the exception: it hands the open connection over to
' the returned reader. Exceptions from the command are caught and stored on request.Exception (and
' in ErrorList for SQL Server), and the method returns a default value instead of throwing.
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.Common
Imports System.Xml.Serialization
''' <summary>
''' Selects which IDataHelper implementation DataBlock.GetDataHelper returns.
''' </summary>
<Serializable()> _
Public Enum DataHelperType
	SQLServer
	OleDB
End Enum

''' <summary>
''' Common contract for both providers, so callers can switch between SQL Server and OLE DB without
''' changing call sites. The Execute methods report failure through the request and a default result
''' rather than by throwing.
''' </summary>
Public Interface IDataHelper
	Property ConnectionString() As String
	Property ErrorList() As ArrayList
	Function TestConnectionString(ByVal connString As String) As Boolean
	Function ExecuteDataSet(ByVal request As DataRequest) As DataSet
	Function ExecuteReader(ByVal request As DataRequest) As IDataReader
	Function ExecuteNonQuery(ByVal request As DataRequest) As Integer
	Function ExecuteAndReadString(ByVal request As DataRequest, ByVal fieldName As String) As String
	Function ExecuteAndReadInteger(ByVal request As DataRequest, ByVal fieldName As String) As Integer
End Interface

<Serializable()> _
Public Class SQLDataHelper
	Implements IDataHelper
	Private _connectionString As String
	''' <summary>
	''' Every SQLDataHelper method clears this at its start, so it only ever holds the exceptions
	''' from the most recent call.
	''' </summary>
	Private _ErrorList As New ArrayList
	Public Property ErrorList() As ArrayList Implements IDataHelper.ErrorList
		Get
			Return _ErrorList
		End Get
		Set(ByVal Value As ArrayList)
			_ErrorList = Value
		End Set
	End Property


	Public Property ConnectionString() As String Implements IDataHelper.ConnectionString
		Get
			Return _connectionString
		End Get
		Set(ByVal Value As String)
			_connectionString = Value
		End Set
	End Property

	''' <summary>
	''' Returns True only if a connection built from connString can be opened; it does not change
	''' ConnectionString. On failure the exception is added to ErrorList, and the connection is
	''' closed and disposed in every case.
	''' </summary>
	Public Function TestConnectionString(ByVal connString As String) As Boolean Implements IDataHelper.TestConnectionString
		_ErrorList.Clear()
		Dim result As Boolean = False
		Dim conn As New SqlClient.SqlConnection(connString)
		Try
			conn.Open()
			result = True
		Catch ex As SqlClient.SqlException
			ErrorList.Add(ex)
			result = False
		Catch ex As Exception
			ErrorList.Add(ex)
			result = False
		Finally
			conn.Close()
			conn.Dispose()
		End Try
		Return result
	End Function

	''' <summary>
	''' Fills a new DataSet with every result set the command returns. On failure the same DataSet
	''' is returned empty or partly filled, so callers must check request.Exception or ErrorList
	''' rather than the result.
	''' </summary>
	Public Function ExecuteDataSet(ByVal request As DataRequest) As DataSet Implements IDataHelper.ExecuteDataSet
		_ErrorList.Clear()
		Dim conn As New SqlClient.SqlConnection(_connectionString)
		Dim cmd As New SqlClient.SqlCommand
		Dim dad As SqlClient.SqlDataAdapter
		Dim ds As New DataSet
		Dim transaction As SqlClient.SqlTransaction
		Try
			conn.Open()
			cmd.Connection = conn
			cmd.CommandText = request.Command
			cmd.CommandType = request.CommandType
			' Each item is cast to DataRequest.Parameter, and the provider infers the parameter
			' type from the boxed value. For example, an Integer added through AddParameter goes
			' out as an integer parameter, not a string.
			If (request.Parameters.Count > 0) Then
				'Add parameters to the command object
				For Each p As DataRequest.Parameter In request.Parameters
					Dim parm As SqlClient.SqlParameter
					parm = cmd.Parameters.Add(p.ParamName, p.ParamValue)
				Next
			End If
			' The transaction must be attached to the command, because SqlCommand refuses to run
			' on a connection that has a pending local transaction unless the command is enlisted
			' in it.
			If request.Transactional Then
				transaction = conn.BeginTransaction
				cmd.Transaction = transaction
			End If
			dad = New SqlClient.SqlDataAdapter(cmd)
			dad.Fill(ds)
		Catch ex As SqlClient.SqlException
			_ErrorList.Add(ex)
			request.Exception = ex
			If request.Transactional AndAlso transaction IsNot Nothing Then
				transaction.Rollback()
			End If
		Catch ex As Exception
			_ErrorList.Add(ex)
			request.Exception = ex
			If request.Transactional AndAlso transaction IsNot Nothing Then
				transaction.Rollback()
			End If
		Finally
			' After Rollback a transaction reports its Connection as Nothing, so this commits only
			' when neither catch block rolled back.
			If request.Transactional AndAlso transaction IsNot Nothing AndAlso transaction.Connection IsNot Nothing Then
				transaction.Commit()
			End If
			If conn.State = ConnectionState.Open Then conn.Close()
			cmd.Dispose()
			' dad stays Nothing when the failure happens before the adapter is created, for
			' example when conn.Open throws.
			If dad IsNot Nothing Then dad.Dispose()
			conn.Dispose()
		End Try
		Return ds
	End Function

	''' <summary>
	''' On success the connection stays open under the returned reader, and closing the reader
	''' closes it. On failure the connection is closed and Nothing is returned.
	''' </summary>
	Public Function ExecuteReader(ByVal request As DataRequest) As System.Data.IDataReader Implements IDataHelper.ExecuteReader
		_ErrorList.Clear()
		Dim reader As SqlClient.SqlDataReader
		Dim conn As New SqlClient.SqlConnection(ConnectionString)
		Dim cmd As New SqlClient.SqlCommand
		Try
			conn.Open()
			cmd.Connection = conn
			cmd.CommandText = request.Command
			cmd.CommandType = request.CommandType
			If (request.Parameters.Count > 0) Then
				'Add parameters to the command object
				For Each p As DataRequest.Parameter In request.Parameters
					Dim parm As SqlClient.SqlParameter
					' In Visual Basic, a Nothing or empty string compares equal to Nothing, so
					' both are sent as String.Empty. For example, a value of Nothing is sent as an
					' empty string, while an Integer 0 gives "0" here and goes out unchanged as
					' the Integer 0.
					If CStr(p.ParamValue) = Nothing Then
						parm = cmd.Parameters.Add(p.ParamName, String.Empty)
					Else
						parm = cmd.Parameters.Add(p.ParamName, p.ParamValue)
					End If
				Next
			End If
			' The success path does no cleanup because the open reader still needs conn; only the
			' catch blocks release it.
			reader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
		Catch ex As SqlClient.SqlException
			_ErrorList.Add(ex)
			request.Exception = ex
			If conn.State <> ConnectionState.Closed Then
				conn.Close()
			End If
			cmd.Dispose()
			conn.Dispose()
		Catch ex As Exception
			_ErrorList.Add(ex)
			request.Exception = ex
			If conn.State <> ConnectionState.Closed Then
				conn.Close()
			End If
			cmd.Dispose()
			conn.Dispose()
		Finally
		End Try
		' reader is Nothing whenever an exception was caught.
		Return reader
	End Function

	''' <summary>
	''' Runs the command and returns fieldName from the first row only, converted to String. It
	''' returns an empty string when there are no rows or the call fails, so an empty result alone
	''' does not tell these cases apart.
	''' </summary>
	Public Function ExecuteAndReadString(ByVal request As DataRequest, ByVal fieldName As String) As String Implements IDataHelper.ExecuteAndReadString
		_ErrorList.Clear()
		Dim reader As SqlClient.SqlDataReader
		Dim val As String = ""
		Dim conn As New SqlClient.SqlConnection(ConnectionString)
		Dim cmd As New SqlClient.SqlCommand
		Try
			conn.Open()
			cmd.Connection = conn
			cmd.CommandText = request.Command
			cmd.CommandType = request.CommandType
			If (request.Parameters.Count > 0) Then
				'Add parameters to the command object
				For Each p As DataRequest.Parameter In request.Parameters
					Dim parm As SqlClient.SqlParameter
					If CStr(p.ParamValue) = Nothing Then
						parm = cmd.Parameters.Add(p.ParamName, String.Empty)
					Else
						parm = cmd.Parameters.Add(p.ParamName, p.ParamValue)
					End If
				Next
			End If
			reader = cmd.ExecuteReader
			If reader.Read Then
				' Assigning the Object to a String uses Visual Basic conversion, so a DBNull value
				' or an unknown fieldName throws. The catch below records that and val stays "".
				val = reader.Item(fieldName)
			End If
			reader.Close()
		Catch ex As SqlClient.SqlException
			_ErrorList.Add(ex)
			request.Exception = ex
			If conn.State <> ConnectionState.Closed Then
				conn.Close()
			End If
			cmd.Dispose()
			conn.Dispose()
		Catch ex As Exception
			_ErrorList.Add(ex)
			request.Exception = ex
			If conn.State <> ConnectionState.Closed Then
				conn.Close()
			End If
			cmd.Dispose()
			conn.Dispose()
		Finally
			' This repeats the close-and-dispose from the catch blocks so the success path is
			' covered too; calling Close and Dispose again on these objects is harmless.
			If conn.State <> ConnectionState.Closed Then
				conn.Close()
			End If
			cmd.Dispose()
			conn.Dispose()
			reader = Nothing
		End Try
		Return val
	End Function

	''' <summary>
	''' Same flow as ExecuteAndReadString, but returns -1 when there are no rows or the call fails.
	''' </summary>
	Public Function ExecuteAndReadInteger(ByVal request As DataRequest, ByVal fieldName As String) As Integer Implements IDataHelper.ExecuteAndReadInteger
		_ErrorList.Clear()
		Dim reader As SqlClient.SqlDataReader
		Dim val As Integer = -1
		Dim conn As New SqlClient.SqlConnection(ConnectionString)
		Dim cmd As New SqlClient.SqlCommand
		Try
			conn.Open()
			cmd.Connection = conn
			cmd.CommandText = request.Command
			cmd.CommandType = request.CommandType
			If (request.Parameters.Count > 0) Then
				'Add parameters to the command object
				For Each p As DataRequest.Parameter In request.Parameters
					Dim parm As SqlClient.SqlParameter
					' Convert.ToString of Nothing gives an empty string, which equals Nothing in a
					' Visual Basic string comparison, so missing values are sent as String.Empty.
					If Convert.ToString(p.ParamValue) = Nothing Then
						parm = cmd.Parameters.Add(p.ParamName, String.Empty)
					Else
						parm = cmd.Parameters.Add(p.ParamName, p.ParamValue)
					End If
				Next
			End If
			reader = cmd.ExecuteReader
			If reader.Read Then
				' Convert.ToInt32 accepts numeric types and numeric strings: a bigint 42 and the
				' text "42" both give 42. DBNull or non-numeric text throws, and val stays -1.
				val = Convert.ToInt32(reader.Item(fieldName))
			End If
			reader.Close()
		Catch ex As SqlClient.SqlException
			_ErrorList.Add(ex)
			request.Exception = ex
			If conn.State <> ConnectionState.Closed Then
				conn.Close()
			End If
			cmd.Dispose()
			conn.Dispose()
		Catch ex As Exception
			_ErrorList.Add(ex)
			request.Exception = ex
			If conn.State <> ConnectionState.Closed Then
				conn.Close()
			End If
			cmd.Dispose()
			conn.Dispose()
		Finally
			If conn.State <> ConnectionState.Closed Then
				conn.Close()
			End If
			cmd.Dispose()
			conn.Dispose()
			reader = Nothing
		End Try
		Return val
	End Function

	''' <summary>
	''' Returns the affected-row count reported by the provider, or -1 when the command fails. The
	''' provider can also report -1 for statements other than inserts, updates and deletes, so
	''' request.Exception is the reliable failure signal.
	''' </summary>
	Public Function ExecuteNonQuery(ByVal request As DataRequest) As Integer Implements IDataHelper.ExecuteNonQuery
		_ErrorList.Clear()
		Dim rows As Integer
		Dim conn As New SqlClient.SqlConnection(ConnectionString)
		Dim cmd As New SqlClient.SqlCommand
		Dim transaction As SqlClient.SqlTransaction
		Try
			conn.Open()
			cmd.Connection = conn
			cmd.CommandText = request.Command
			cmd.CommandType = request.CommandType
			If (request.Parameters.Count > 0) Then
				'Add parameters to the command object
				For Each p As DataRequest.Parameter In request.Parameters
					Dim parm As SqlClient.SqlParameter
					parm = cmd.Parameters.Add(p.ParamName, p.ParamValue)
				Next
			End If
			If request.Transactional Then
				transaction = conn.BeginTransaction
				cmd.Transaction = transaction
			End If
			rows = cmd.ExecuteNonQuery
		Catch ex As SqlClient.SqlException
			_ErrorList.Add(ex)
			request.Exception = ex
			If request.Transactional AndAlso transaction IsNot Nothing Then
				transaction.Rollback()
			End If
			rows = -1
		Catch ex As Exception
			_ErrorList.Add(ex)
			request.Exception = ex
			If request.Transactional AndAlso transaction IsNot Nothing Then
				transaction.Rollback()
			End If
			rows = -1
		Finally
			If request.Transactional AndAlso transaction IsNot Nothing AndAlso transaction.Connection IsNot Nothing Then
				transaction.Commit()
			End If
			' Dispose closes the connection if it is still open, which is why there is no explicit
			' Close here.
			cmd.Dispose()
			conn.Dispose()
		End Try
		Return rows
	End Function
End Class

''' <summary>
''' OLE DB counterpart of SQLDataHelper with the same call flow. These methods never add to
''' ErrorList, so failures show only through request.Exception or the return value.
''' </summary>
<Serializable()> _
Public Class OleDBDataHelper
	Implements IDataHelper
	Private _connectionString As String
	Private _ErrorList As New ArrayList
	Public Property ErrorList() As ArrayList Implements IDataHelper.ErrorList
		Get
			Return _ErrorList
		End Get
		Set(ByVal Value As ArrayList)
			_ErrorList = Value
		End Set
	End Property


	Public Property ConnectionString() As String Implements IDataHelper.ConnectionString
		Get
			Return _connectionString
		End Get
		Set(ByVal Value As String)
			_connectionString = Value
		End Set
	End Property

	''' <summary>
	''' Reports only whether a connection from connString opens; the caught exception is discarded,
	''' so no detail of the failure is kept.
	''' </summary>
	Public Function TestConnectionString(ByVal connString As String) As Boolean Implements IDataHelper.TestConnectionString
		Dim result As Boolean = False
		Dim conn As New OleDb.OleDbConnection(connString)
		Try
			conn.Open()
			result = True
		Catch ex As OleDb.OleDbException
			result = False
		Catch ex As Exception
			result = False
		Finally
			conn.Close()
		End Try
		Return result
	End Function

	Public Function ExecuteDataSet(ByVal request As DataRequest) As DataSet Implements IDataHelper.ExecuteDataSet
		Dim conn As New OleDb.OleDbConnection(_connectionString)
		Dim cmd As New OleDb.OleDbCommand
		Dim dad As OleDb.OleDbDataAdapter
		Dim ds As New DataSet
		Dim transaction As OleDb.OleDbTransaction
		Try
			conn.Open()
			cmd.Connection = conn
			cmd.CommandText = request.Command
			cmd.CommandType = request.CommandType
			If (request.Parameters.Count > 0) Then
				'Add parameters to the command object
				For Each p As DataRequest.Parameter In request.Parameters
					Dim parm As OleDb.OleDbParameter
					' OLE DB binds text-command parameters by position to ? placeholders, so
					' AddParameter calls must be made in placeholder order. Values go through
					' unchanged; there is no String.Empty substitution as in the SQL Server
					' readers.
					parm = cmd.Parameters.Add(p.ParamName, p.ParamValue)
				Next
			End If
			If request.Transactional Then
				transaction = conn.BeginTransaction
				cmd.Transaction = transaction
			End If
			dad = New OleDb.OleDbDataAdapter(cmd)
			dad.Fill(ds)
		Catch ex As OleDb.OleDbException
			request.Exception = ex
			If request.Transactional AndAlso transaction IsNot Nothing Then
				transaction.Rollback()
			End If
		Catch ex As Exception
			request.Exception = ex
			If request.Transactional AndAlso transaction IsNot Nothing Then
				transaction.Rollback()
			End If
		Finally
			If request.Transactional AndAlso transaction IsNot Nothing AndAlso transaction.Connection IsNot Nothing Then
				transaction.Commit()
			End If
			If conn.State = ConnectionState.Open Then conn.Close()
		End Try
		Return ds
	End Function

	''' <summary>
	''' On success the connection stays open under the reader, which is returned with
	''' CloseConnection, so the caller must close the reader. On failure, Nothing is returned and
	''' conn is closed.
	''' </summary>
	Public Function ExecuteReader(ByVal request As DataRequest) As IDataReader Implements IDataHelper.ExecuteReader
		Dim reader As OleDb.OleDbDataReader
		Dim conn As New OleDb.OleDbConnection(ConnectionString)
		Dim cmd As New OleDb.OleDbCommand
		Try
			conn.Open()
			cmd.Connection = conn
			cmd.CommandText = request.Command
			cmd.CommandType = request.CommandType
			If (request.Parameters.Count > 0) Then
				'Add parameters to the command object
				For Each p As DataRequest.Parameter In request.Parameters
					Dim parm As OleDb.OleDbParameter
					parm = cmd.Parameters.Add(p.ParamName, p.ParamValue)
				Next
			End If
			reader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
		Catch ex As OleDb.OleDbException
			request.Exception = ex
		Catch ex As Exception
			request.Exception = ex
		Finally
			' reader is still Nothing exactly when ExecuteReader did not complete, which is how
			' this block knows it must close conn itself.
			If reader Is Nothing Then conn.Close()
		End Try
		Return reader
	End Function

	''' <summary>
	''' Same transaction handling and -1 failure result as SQLDataHelper.ExecuteNonQuery.
	''' </summary>
	Public Function ExecuteNonQuery(ByVal request As DataRequest) As Integer Implements IDataHelper.ExecuteNonQuery
		Dim rows As Integer
		Dim conn As New OleDb.OleDbConnection(ConnectionString)
		Dim cmd As New OleDb.OleDbCommand
		Dim transaction As OleDb.OleDbTransaction
		Try
			conn.Open()
			cmd.Connection = conn
			cmd.CommandText = request.Command
			cmd.CommandType = request.CommandType
			If (request.Parameters.Count > 0) Then
				'Add parameters to the command object
				For Each p As DataRequest.Parameter In request.Parameters
					Dim parm As OleDb.OleDbParameter
					parm = cmd.Parameters.Add(p.ParamName, p.ParamValue)
				Next
			End If
			If request.Transactional Then
				transaction = conn.BeginTransaction
				cmd.Transaction = transaction
			End If
			rows = cmd.ExecuteNonQuery
		Catch ex As OleDb.OleDbException
			request.Exception = ex
			If request.Transactional AndAlso transaction IsNot Nothing Then
				transaction.Rollback()
			End If
			rows = -1
		Catch ex As Exception
			request.Exception = ex
			If request.Transactional AndAlso transaction IsNot Nothing Then
				transaction.Rollback()
			End If
			rows = -1
		Finally
			If request.Transactional AndAlso transaction IsNot Nothing AndAlso transaction.Connection IsNot Nothing Then
				transaction.Commit()
			End If
			cmd.Dispose()
			conn.Dispose()
		End Try
		Return rows
	End Function

	''' <summary>
	''' Reads fieldName from the first row as a String and returns "" when there is no row or the
	''' call fails. The reader is closed before the connection it reads from.
	''' </summary>
	Public Function ExecuteAndReadString(ByVal request As DataRequest, ByVal fieldName As String) As String Implements IDataHelper.ExecuteAndReadString
		Dim reader As OleDb.OleDbDataReader
		Dim val As String = ""
		Dim conn As New OleDb.OleDbConnection(ConnectionString)
		Dim cmd As New OleDb.OleDbCommand
		Try
			conn.Open()
			cmd.Connection = conn
			cmd.CommandText = request.Command
			cmd.CommandType = request.CommandType
			If (request.Parameters.Count > 0) Then
				'Add parameters to the command object
				For Each p As DataRequest.Parameter In request.Parameters
					Dim parm As OleDb.OleDbParameter
					parm = cmd.Parameters.Add(p.ParamName, p.ParamValue)
				Next
			End If
			reader = cmd.ExecuteReader
			If reader.Read Then
				val = reader.Item(fieldName)
			End If
		Catch ex As OleDb.OleDbException
			request.Exception = ex
		Catch ex As Exception
			request.Exception = ex
		Finally
			' reader is Nothing if the failure happened before ExecuteReader returned.
			If reader IsNot Nothing Then reader.Close()
			conn.Close()
			cmd.Dispose()
			conn.Dispose()
		End Try
		Return val
	End Function

	Public Function ExecuteAndReadInteger(ByVal request As DataRequest, ByVal fieldName As String) As Integer Implements IDataHelper.ExecuteAndReadInteger
		Dim reader As OleDb.OleDbDataReader
		Dim val As Integer = -1
		Dim conn As New OleDb.OleDbConnection(ConnectionString)
		Dim cmd As New OleDb.OleDbCommand
		Try
			conn.Open()
			cmd.Connection = conn
			cmd.CommandText = request.Command
			cmd.CommandType = request.CommandType
			If (request.Parameters.Count > 0) Then
				'Add parameters to the command object
				For Each p As DataRequest.Parameter In request.Parameters
					Dim parm As OleDb.OleDbParameter
					parm = cmd.Parameters.Add(p.ParamName, p.ParamValue)
				Next
			End If
			reader = cmd.ExecuteReader
			If reader.Read Then
				' CType to Int32 converts numeric values and numeric strings, but DBNull throws
				' and val stays -1.
				val = CType(reader.Item(fieldName), Int32)
			End If
		Catch ex As OleDb.OleDbException
			request.Exception = ex
		Catch ex As Exception
			request.Exception = ex
		Finally
			If reader IsNot Nothing Then reader.Close()
			conn.Close()
			cmd.Dispose()
			conn.Dispose()
		End Try
		Return val
	End Function
End Class

<Serializable()> _
Public Class DataBlock
	''' <summary>
	''' Any value outside the enum, such as CType(5, DataHelperType), falls to Case Else and returns
	''' Nothing. The returned helper still needs ConnectionString set before any Execute call.
	''' </summary>
	Public Shared Function GetDataHelper(ByVal helperType As DataHelperType) As IDataHelper
		Select Case helperType
			Case DataHelperType.SQLServer
				Return New SQLDataHelper
			Case DataHelperType.OleDB
				Return New OleDBDataHelper
			Case Else
				Return Nothing
		End Select

	End Function

End Class

''' <summary>
''' Describes one command for an IDataHelper: its text, type, parameters and whether to wrap it in a
''' transaction. The helpers write back to it on failure and never clear Exception, so a reused
''' request keeps an earlier error unless the caller resets it.
''' </summary>
<Serializable()> _
Public Class DataRequest
	Private _commandType As CommandType
	Private _command As String
	Private _transactional As Boolean
	''' <summary>
	''' A 1-based Visual Basic Collection. Every helper casts each item to DataRequest.Parameter, so
	''' anything else added here makes the call fail.
	''' </summary>
	Private _parameters As New Collection
	Private _dataSet As DataSet
	Private _exception As Exception
	''' <summary>
	''' Must be set before execution: the field starts at 0, which matches no CommandType member,
	''' and assigning it to a command throws, which the helpers record as a failure.
	''' </summary>
	Public Property CommandType() As CommandType
		Get
			Return _commandType
		End Get
		Set(ByVal Value As CommandType)
			_commandType = Value
		End Set
	End Property

	Public Property Command() As String
		Get
			Return _command
		End Get
		Set(ByVal Value As String)
			_command = Value
		End Set
	End Property

	Public Property Parameters() As Microsoft.VisualBasic.Collection
		Get
			Return _parameters
		End Get
		Set(ByVal Value As Microsoft.VisualBasic.Collection)
			_parameters = Value
		End Set
	End Property

	''' <summary>
	''' When True, ExecuteDataSet and ExecuteNonQuery run inside a local transaction that is
	''' committed on success and rolled back on failure. The reader methods ignore this flag.
	''' </summary>
	Public Property Transactional() As Boolean
		Get
			Return _transactional
		End Get
		Set(ByVal Value As Boolean)
			_transactional = Value
		End Set
	End Property

	Public Property Exception() As Exception
		Get
			Return _exception
		End Get
		Set(ByVal Value As Exception)
			_exception = Value
		End Set
	End Property

	''' <summary>
	''' Appends in call order, which is also the binding order for OLE DB positional parameters.
	''' </summary>
	Public Sub AddParameter(ByVal name As String, ByVal value As String)
		Dim p As New DataRequest.Parameter(name, value)
		Parameters.Add(p)
		p = Nothing
	End Sub

	''' <summary>
	''' Keeps the value as a boxed Integer, so the provider infers an integer parameter type rather
	''' than a string one.
	''' </summary>
	Public Sub AddParameter(ByVal name As String, ByVal value As Integer)
		Dim p As New DataRequest.Parameter(name, value)
		Parameters.Add(p)
		p = Nothing
	End Sub


	''' <summary>
	''' A name and value pair that each helper copies onto a provider parameter; ParamValue is
	''' Object so one class carries both string and integer values.
	''' </summary>
	Public Class Parameter
		Private _paramName As String
		Private _paramValue As Object
		''' <summary>
		''' Leaves both name and value Nothing; the SQL Server reader methods send a Nothing value
		''' as String.Empty.
		''' </summary>
		Public Sub New()

		End Sub
		Public Sub New(ByVal name As String, ByVal value As String)
			Me.ParamName() = name
			Me.ParamValue() = value
		End Sub

		Public Sub New(ByVal name As String, ByVal value As Integer)
			Me.ParamName() = name
			Me.ParamValue() = value
		End Sub

		Public Property ParamName() As String
			Get
				Return _paramName
			End Get
			Set(ByVal Value As String)
				_paramName = Value
			End Set
		End Property

		Public Property ParamValue() As Object
			Get
				Return _paramValue
			End Get
			Set(ByVal Value As Object)
				_paramValue = Value
			End Set
		End Property
	End Class
End Class
