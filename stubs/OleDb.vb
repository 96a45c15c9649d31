' Stand-in for the Access (Jet/ACE) OleDb engine, which Mono lacks: the OleDb types and members
' that the library calls, working on a real SQLite database through Mono.Data.Sqlite. The file
' that the connection string's data source names is opened as a SQLite database. Access forms
' that SQLite lacks are handled here: #MM/dd/yyyy# date literals become 'yyyy-MM-dd', and
' Now(), Month() and Len() are registered as functions.
Imports System.Data
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace OleDb

    Public Class OleDbException
        Inherits DbException

        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class OleDbConnection
        Private _sqlite As SqliteConnection

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(NowFunction))
            SqliteFunction.RegisterFunction(GetType(MonthFunction))
            SqliteFunction.RegisterFunction(GetType(LenFunction))
        End Sub

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Property ConnectionString As String

        ''' <summary>The data source as the connection string gives it.</summary>
        Public ReadOnly Property DataSource As String
            Get
                Dim m = Regex.Match(ConnectionString, "data source\s*=\s*([^;]*)", RegexOptions.IgnoreCase)
                Return If(m.Success, m.Groups(1).Value.Trim(), "")
            End Get
        End Property

        ''' <summary>The database's name: its file name without the extension.</summary>
        Public ReadOnly Property Database As String
            Get
                Return Path.GetFileNameWithoutExtension(DataSource.Replace("\", "/"))
            End Get
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(_sqlite Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Public Sub Open()
            Dim file = FindFile(DataSource)
            If file Is Nothing Then Throw New OleDbException("Could not find file '" & DataSource & "'.", Nothing)
            _sqlite = New SqliteConnection("Data Source=" & file)
            _sqlite.Open()
        End Sub

        Public Sub Close()
            If _sqlite IsNot Nothing Then _sqlite.Close()
            _sqlite = Nothing
        End Sub

        Friend ReadOnly Property Sqlite As SqliteConnection
            Get
                Return _sqlite
            End Get
        End Property

        ''' <summary>
        ''' Windows paths are case-blind and written with "\": each part of the path is matched
        ''' to the entry of its folder whose name differs at most in case.
        ''' </summary>
        Private Shared Function FindFile(ByVal source As String) As String
            Dim parts = source.Replace("\", "/").Split("/"c)
            Dim found = If(parts(0) = "", "/", parts(0))
            For Each part In parts.Skip(1)
                If part = "" Then Continue For
                Dim exact = Path.Combine(found, part)
                If File.Exists(exact) OrElse Directory.Exists(exact) Then
                    found = exact
                    Continue For
                End If
                If Not Directory.Exists(found) Then Return Nothing
                found = Directory.GetFileSystemEntries(found).FirstOrDefault(Function(e) String.Equals(Path.GetFileName(e), part, StringComparison.OrdinalIgnoreCase))
                If found Is Nothing Then Return Nothing
            Next
            Return If(File.Exists(found), found, Nothing)
        End Function
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Private ReadOnly _sql As String
        Private ReadOnly _connection As OleDbConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            _sql = sql
            _connection = connection
        End Sub

        ''' <summary>Values for the statement's "?" marks, bound in the order they are added.</summary>
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Function ExecuteReader() As OleDbDataReader
            Return Run(Function() New OleDbDataReader(ToSqlite(_sql, _connection, Parameters).ExecuteReader()))
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Run(Function() ToSqlite(_sql, _connection, Parameters).ExecuteNonQuery())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>Builds the SQLite command; like OleDb, it needs SQL and an open connection.</summary>
        Friend Shared Function ToSqlite(ByVal sql As String, ByVal connection As OleDbConnection, Optional ByVal parameters As OleDbParameterCollection = Nothing) As SqliteCommand
            If String.IsNullOrEmpty(sql) Then Throw New InvalidOperationException("The command has no SQL text.")
            If connection Is Nothing OrElse connection.State <> ConnectionState.Open Then Throw New InvalidOperationException("The connection is not open.")
            Dim text = Regex.Replace(sql, "#(\d{1,2})/(\d{1,2})/(\d{4})#", Function(m) "'" & New Date(CInt(m.Groups(3).Value), CInt(m.Groups(1).Value), CInt(m.Groups(2).Value)).ToString("yyyy-MM-dd") & "'")
            Dim command As New SqliteCommand(text, connection.Sqlite)
            If parameters IsNot Nothing Then
                For Each value In parameters.Values
                    command.Parameters.Add(New SqliteParameter With {.Value = value})
                Next
            End If
            Return command
        End Function

        ''' <summary>Engine errors reach the caller as OleDbException, as OleDb gives them.</summary>
        Friend Shared Function Run(Of T)(ByVal work As Func(Of T)) As T
            Try
                Return work()
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        ''' <summary>As in OleDb, the name is not used: values go to the "?" marks by position.</summary>
        Public Sub AddWithValue(ByVal name As String, ByVal value As Object)
            Values.Add(value)
        End Sub
    End Class

    Public Class OleDbDataReader
        Private ReadOnly _reader As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            _reader = reader
        End Sub

        Public Function Read() As Boolean
            Return _reader.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return _reader(name)
            End Get
        End Property

        Public Sub Close()
            _reader.Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Private ReadOnly _sql As String
        Private ReadOnly _connection As OleDbConnection

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            _sql = sql
            _connection = connection
        End Sub

        Public Function Fill(ByVal table As DataTable) As Integer
            Return Run(Function(a) a.Fill(table))
        End Function

        Public Function Fill(ByVal dataSet As DataSet, ByVal tableName As String) As Integer
            Return Run(Function(a) a.Fill(dataSet, tableName))
        End Function

        ''' <summary>Like OleDb's Fill, it opens a closed connection for the read and closes it after.</summary>
        Private Function Run(ByVal fill As Func(Of SqliteDataAdapter, Integer)) As Integer
            Dim wasClosed = _connection.State = ConnectionState.Closed
            If wasClosed Then _connection.Open()
            Try
                Return OleDbCommand.Run(Function() fill(New SqliteDataAdapter(OleDbCommand.ToSqlite(_sql, _connection))))
            Finally
                If wasClosed Then _connection.Close()
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    <SqliteFunction(Name:="NOW", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Friend Class NowFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
        End Function
    End Class

    <SqliteFunction(Name:="MONTH", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class MonthFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If args(0) Is Nothing OrElse IsDBNull(args(0)) Then Return DBNull.Value
            Return Date.Parse(args(0).ToString(), CultureInfo.InvariantCulture).Month
        End Function
    End Class

    <SqliteFunction(Name:="LEN", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class LenFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If args(0) Is Nothing OrElse IsDBNull(args(0)) Then Return DBNull.Value
            Return args(0).ToString().Length
        End Function
    End Class
End Namespace
