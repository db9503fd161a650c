Imports System.Net
Imports PribeZo.MainModule

' The HTTP API as the program starts it, a real HttpServer with a MyHandler on loopback,
' over the SQL Server stand-in.
Public Class HttpApiTests
    Private Shared apiPort As Integer

    Public Sub New()
        Database.Start()
        If apiPort = 0 Then
            apiPort = FreePort()
            Exec("update settings1 set HttpPort = " & apiPort & ", QueueHttpMessage = 1")
            Connect()
            StartHttpApi()
        End If
        QueueHttpMessage = False
        ThruInternet = False
        For Each table As String In {"UserManagement", "groupmaster", "contactmaster", "Outbox", "sent", "notsend"}
            Exec("delete from " & table)
        Next
        Exec("insert into UserManagement values ('demo', 'secret', '12/31/2099', 10, 1, 'Flexible', 'Flexible')")
    End Sub

    Private Function Submit(ByVal query As String) As String
        Return New WebClient().DownloadString("http://127.0.0.1:" & apiPort & "/" & query)
    End Function

    Private Function Credit() As Integer
        Return Scalar("select Credit from UserManagement where UserName = 'demo'")
    End Function

    <Fact>
    Public Sub OneNumberIsQueuedInOutboxAndChargedPerPart()
        Dim text As String = New String("a"c, 200)
        Assert.Equal("Submitted Successfully...", Submit("?username=demo&password=secret&mobileno=9876543210&message=" & text & "&priority=2&channel=SIM2"))
        Dim row = New SqlClient.SqlCommand("select mobileno, message, channel, priority, status, scheme from Outbox", con2).ExecuteReader()
        Assert.True(row.Read())
        Assert.Equal(New Object() {"9876543210", text, "SIM2", 2, "pending", 0}, Enumerable.Range(0, 6).Select(Function(i) row(i)).ToArray())
        Assert.False(row.Read())
        row.Close()
        Assert.Equal(8, Credit())
    End Sub

    <Fact>
    Public Sub AListGetsARowANumberAsFarAsTheCreditGoes()
        Exec("update UserManagement set Credit = 2")
        Assert.Equal("Submitted Successfully...", Submit("?username=demo&password=secret&mobileno=111,222,333&message=Hi"))
        Assert.Equal(2L, Scalar("select count(*) from Outbox where mobileno in ('111', '222')"))
        Assert.Equal(2L, Scalar("select count(*) from Outbox"))
        Assert.Equal(0, Credit())
    End Sub

    <Fact>
    Public Sub AGroupQueuesEachActiveContact()
        Exec("insert into groupmaster values ('friends')")
        Exec("insert into contactmaster values ('111', 'friends', 1)")
        Exec("insert into contactmaster values ('222', 'friends', 1)")
        Exec("insert into contactmaster values ('333', 'friends', 0)")
        Assert.Equal("Group message submitted successfully.", Submit("?username=demo&password=secret&group=friends&message=Hi"))
        Assert.Equal(2L, Scalar("select count(*) from Outbox where mobileno in ('111', '222') and status = 'Pending'"))
        Assert.Equal(2L, Scalar("select count(*) from Outbox"))
        ' A contact that can't be queued gives the error reply, not success.
        Exec("alter table Outbox rename to OutboxAway")
        Try
            Assert.Equal("", Submit("?username=demo&password=secret&group=friends&message=Hi"))
        Finally
            Exec("alter table OutboxAway rename to Outbox")
        End Try
    End Sub

    ' A gateway of the test's own: it keeps each URL asked for and answers with the next of its replies.
    Private Class Gateway
        Inherits RedCorona.Net.SubstitutingFileReader
        Public ReadOnly Urls As New List(Of String)
        Public Replies As New Queue(Of String)

        Public Overrides Function Process(ByVal server As RedCorona.Net.HttpServer, ByVal request As RedCorona.Net.HttpRequest, ByVal response As RedCorona.Net.HttpResponse) As Boolean
            Urls.Add(request.Url)
            response.Content = Replies.Dequeue()
            Return True
        End Function
    End Class

    <Fact>
    Public Sub TheGatewayGetsMobileRequestNumbersARequestAsFarAsTheCreditGoesAndEachIsLogged()
        Dim gateway As New Gateway()
        gateway.Replies = New Queue(Of String)({"ACCEPTED 1", "REJECTED"})
        Dim port As Integer = FreePort()
        Dim server As New RedCorona.Net.HttpServer(port, gateway)
        ThruInternet = True
        URL = "http://127.0.0.1:" & port & "/send?user=<username>&pass=<password>&to=<mobileno>&text=<message>"
        UName = "gw user"
        PWord = "p&w"
        ResponseAnswer = "ACCEPTED"
        MobileRequest = 2
        Exec("update UserManagement set Credit = 3")
        Assert.Equal("Submitted Successfully...", Submit("?username=demo&password=secret&mobileno=111,222,333,444&message=Hi"))
        Assert.Equal({"/send?user=gw+user&pass=p%26w&to=111,222&text=Hi+Powered+by+www.smsvendor.example",
                      "/send?user=gw+user&pass=p%26w&to=333&text=Hi+Powered+by+www.smsvendor.example"}, gateway.Urls)
        Assert.Equal(2L, Scalar("select count(*) from sent where mobileno in ('111', '222') and message = 'Hi Powered by www.smsvendor.example'"))
        Assert.Equal(1L, Scalar("select count(*) from notsend"))
        Assert.Equal(1L, Scalar("select count(*) from notsend where mobileno = '333'"))
        Assert.Equal(0, Credit())
    End Sub

    <Fact>
    Public Sub QueueModeAnswersSuccessAndTheQueueThreadSubmits()
        QueueHttpMessage = True
        Assert.Equal("Success", Submit("?username=demo&password=secret&mobileno=9876543210&message=Hi"))
        For attempt As Integer = 1 To 50
            If Credit() < 10 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal(9, Credit())
        Assert.Equal("9876543210", Scalar("select mobileno from Outbox"))
    End Sub

    <Fact>
    Public Sub RefusalsOfWrongOrMissingFields()
        Exec("insert into UserManagement values ('old', 'pw', '01/01/2020', 10, 1, 'Fixed', 'Fixed')")
        Exec("insert into UserManagement values ('broke', 'pw', '12/31/2099', 0, 1, 'Fixed', 'Fixed')")
        Exec("insert into UserManagement values ('off', 'pw', '12/31/2099', 10, 0, 'Fixed', 'Fixed')")
        Assert.Equal("Username and Password not Valid", Submit("?username=demo&password=wrong&mobileno=1&message=Hi"))
        Assert.Equal("Your Validity is Expired", Submit("?username=old&password=pw&mobileno=1&message=Hi"))
        Assert.Equal("Your SMS Credit Is 0", Submit("?username=broke&password=pw&mobileno=1&message=Hi"))
        Assert.Equal(0L, Scalar("select count(*) from UserManagement where UserName in ('old', 'broke') and CheckActive = 'True'"))
        Assert.Equal("InActive User", Submit("?username=off&password=pw&mobileno=1&message=Hi"))
        Assert.Equal("Group does not exist or deactivated.", Submit("?username=demo&password=secret&group=nobody&message=Hi"))
        Assert.Equal("", Submit("favicon.ico"))
        Assert.Equal(0L, Scalar("select count(*) from Outbox"))
    End Sub
End Class
