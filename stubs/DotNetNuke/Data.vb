' Stand-in for DotNetNuke's data layer: one SQLite file (Mono.Data.Sqlite) holds the host's tables
' and the document repository's tables. Values always go in as parameters @p0, @p1, ...
Imports Mono.Data.Sqlite

Namespace DotNetNuke.Data
  Public Class SqliteHelper
    Private Shared _connectionString As String

    ''' <summary>From the "SiteSqlServer" connection string unless set; |DataDirectory| is App_Data.</summary>
    Public Shared Property ConnectionString As String
      Get
        If _connectionString Is Nothing Then
          Dim dataDir As String = IO.Path.Combine(Common.Globals.ApplicationMapPath, "App_Data")
          _connectionString = Configuration.ConfigurationManager.ConnectionStrings("SiteSqlServer").ConnectionString.Replace("|DataDirectory|", dataDir)
        End If
        Return _connectionString
      End Get
      Set(value As String)
        _connectionString = value
      End Set
    End Property

    Private Shared Function Command(sql As String, args() As Object) As SqliteCommand
      Dim cn As New SqliteConnection(ConnectionString)
      cn.Open()
      Dim cmd As New SqliteCommand(sql, cn)
      For i As Integer = 0 To args.Length - 1
        cmd.Parameters.Add(New SqliteParameter("@p" & i.ToString, If(args(i), DBNull.Value)))
      Next
      Return cmd
    End Function

    Public Shared Function ExecuteReader(sql As String, ParamArray args() As Object) As IDataReader
      Return Command(sql, args).ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    Public Shared Function ExecuteTable(sql As String, ParamArray args() As Object) As DataTable
      Return Common.Globals.ConvertDataReaderToDataTable(ExecuteReader(sql, args))
    End Function

    Public Shared Function ExecuteScalar(sql As String, ParamArray args() As Object) As Object
      Using cmd As SqliteCommand = Command(sql, args)
        Try
          Dim value As Object = cmd.ExecuteScalar()
          Return If(TypeOf value Is DBNull, Nothing, value)
        Finally
          cmd.Connection.Close()
        End Try
      End Using
    End Function

    Public Shared Function ExecuteNonQuery(sql As String, ParamArray args() As Object) As Integer
      Using cmd As SqliteCommand = Command(sql, args)
        Try
          Return cmd.ExecuteNonQuery()
        Finally
          cmd.Connection.Close()
        End Try
      End Using
    End Function
  End Class
End Namespace
