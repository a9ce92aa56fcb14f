Imports System.Data
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Linq
Imports System.Net.Sockets

Namespace ReportingLibrary
    ''' <summary>
    ''' The report database the collectors write to, created through the core library's EF context on the SQL
    ''' Server stand-in on 127.0.0.1 (port from SQLSTANDIN_PORT, else 14330). When nothing listens there, the stand-in built beside
    ''' the solution is started for the tests and stopped after them. Nothing is started until a
    ''' test asks for the database.
    ''' </summary>
    Public Class ReportDatabase
        Implements IDisposable

        Private _server As Process
        Private _dataFolder As String
        Private _connectionString As String

        Public ReadOnly Property ConnectionString As String
            Get
                If _connectionString Is Nothing Then
                    Open()
                End If
                Return _connectionString
            End Get
        End Property

        Private Sub Open()
            Dim port As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_PORT"), "14330")
            Dim database As String = "Reporting013_" & Guid.NewGuid().ToString("N").Substring(0, 8)
            Dim master As String = "Data Source=127.0.0.1," & port & ";Initial Catalog=master;User ID=sa;Password=StandIn1;Pooling=false"
            If Not Listening(CInt(port)) Then
                StartStandIn(port)
            End If
            _connectionString = master.Replace("Initial Catalog=master", "Initial Catalog=" & database)
            ' Created as the desktop creates it: the core library's EF context, migrated to its model on first use.
            AgentRequest.OnOwnThread(
                Sub()
                    Using context As New Pelvera.SPInsight.Core.Models.DataModels.SharePointContext(_connectionString)
                        context.Database.Initialize(False)
                    End Using
                End Sub)
        End Sub

        Private Sub StartStandIn(port As String)
            Dim root As String = AppDomain.CurrentDomain.BaseDirectory
            Do Until root Is Nothing OrElse File.Exists(Path.Combine(root, "SPInsight.sln"))
                root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
            Loop
            Dim serverDll As String = Path.Combine(root, "stubs", "SqlServer", "bin", "Debug", "net10.0", "SqlServer.dll")
            _dataFolder = Path.Combine(Path.GetTempPath(), "sqlstandin013_" & Guid.NewGuid().ToString("N"))
            Dim start As New ProcessStartInfo("dotnet", """" & serverDll & """ --port " & port & " --data """ & _dataFolder & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
            _server = Process.Start(start)
            For i As Integer = 1 To 100
                If Listening(CInt(port)) Then
                    Exit For
                End If
                Threading.Thread.Sleep(200)
            Next
        End Sub

        Private Shared Function Listening(port As Integer) As Boolean
            Try
                Using client As New TcpClient()
                    client.Connect("127.0.0.1", port)
                    Return True
                End Using
            Catch ex As SocketException
                Return False
            End Try
        End Function

        ''' <summary>The tests' own reads and writes: in no transaction that a test thread carries.</summary>
        Private ReadOnly Property OwnConnectionString As String
            Get
                Return ConnectionString & ";Enlist=false"
            End Get
        End Property

        Public Sub Execute(sql As String)
            Using connection As New SqlConnection(OwnConnectionString)
                connection.Open()
                Using command As New SqlCommand(sql, connection)
                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The rows stored for the job, each as its chosen columns joined by "|", in insert order.
        ''' </summary>
        Public Function Rows(table As String, jobId As String, ParamArray columns As String()) As String()
            Dim result As New DataTable()
            Using adapter As New SqlDataAdapter("SELECT " & String.Join(", ", columns.Select(Function(c) "[" & c & "]")) & " FROM " & table & " WHERE [jobId] = @jobId ORDER BY [Id]", OwnConnectionString)
                adapter.SelectCommand.Parameters.AddWithValue("@jobId", CInt(jobId))
                adapter.Fill(result)
            End Using
            Return result.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) Convert.ToString(v)))).ToArray()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _server IsNot Nothing AndAlso Not _server.HasExited Then
                _server.Kill()
                _server.WaitForExit(5000)
                Directory.Delete(_dataFolder, True)
            End If
        End Sub
    End Class
End Namespace
