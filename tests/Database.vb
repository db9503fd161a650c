Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports PribeZo.MainModule

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Starts the SQL Server stand-in once for the test run, on a free loopback port with a new SQLite file,
' points the program's ConSettings.txt at it and connects as the program does.
Friend Module Database
    Private started As Boolean

    Sub Start()
        If started Then Return
        Dim port As Integer = FreePort()
        Dim args() As String = {CStr(port), Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql")}
        Dim thr As New Thread(Sub() SqlServer.Main(args))
        thr.IsBackground = True
        thr.Start()
        For attempt As Integer = 1 To 100
            Try
                Using probe As New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        File.WriteAllText(Path.Combine(Application.StartupPath, "ConSettings.txt"),
            "Data Source=127.0.0.1," & port & ";User ID=sa;Password=PribeZo;MultipleActiveResultSets=True")
        Connect()
        started = True
    End Sub

    Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ' The tests' own statements go on con2, which the program opens and leaves to them, so that they never
    ' share a connection with the handler's threads.
    Sub Exec(ByVal sql As String)
        Dim cmd As New SqlCommand(sql, con2)
        cmd.ExecuteNonQuery()
    End Sub

    Function Scalar(ByVal sql As String) As Object
        Return New SqlCommand(sql, con2).ExecuteScalar()
    End Function
End Module
