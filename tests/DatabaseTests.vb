Imports System.Data
Imports PribeZo.MainModule

' The connection from ConSettings.txt, the main window's counts and FindNextANo, against the SQL Server stand-in.
Public Class DatabaseTests
    Public Sub New()
        Database.Start()
    End Sub

    <Fact>
    Public Sub ConnectOpensTheThreeConnectionsFromConSettingsAndReadsTheSettings()
        Exec("update settings1 set chkauto = 1")
        con.Close()
        Connect()
        Assert.True(AutoStart)
        Assert.Equal(ConnectionState.Open, con.State)
        Assert.Equal(ConnectionState.Open, con1.State)
        Assert.Equal(ConnectionState.Open, con2.State)
        Assert.Contains("MultipleActiveResultSets=True", con.ConnectionString)
    End Sub

    <Fact>
    Public Sub RefreshCaptionShowsTheCountsAndTodaysCounts()
        Dim today As String = Date.Now.ToString("MM/dd/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture)
        For Each table As String In {"Outbox", "sent", "notsend", "Received", "schedulesms", "AutoreplyDetails"}
            Exec("delete from " & table)
        Next
        Exec("insert into Outbox values (1, '1', 'a', '" & today & "', 'Any', 1, 'pending', 0)")
        Exec("insert into Outbox values (2, '1', 'a', '01/02/2020 10:00:00 AM', 'Any', 1, 'pending', 0)")
        Exec("insert into Received values (1, '1', 'a', '01/02/2020 10:00:00 AM')")
        Exec("insert into AutoreplyDetails values (1, '1', 'a', '" & today & "')")
        ObjMDI = New PribeZo.MDIParent()
        RefreshCaption()
        Assert.Equal("Outbox (2)", ObjMDI.cmdoutbox.Text)
        Assert.Equal("Today (1)", ObjMDI.lblout.Text)
        Assert.Equal("Inbox (1)", ObjMDI.cmdinbox.Text)
        Assert.Equal("Today", ObjMDI.lblin.Text)
        Assert.Equal("A.Reply(1)", ObjMDI.cmdAutoReplyEntry.Text)
        Assert.Equal("Today (1)", ObjMDI.lblAutoReply.Text)
        Assert.Equal("Sent", ObjMDI.cmdsent.Text)
        Assert.Equal("Today", ObjMDI.lblsuc.Text)
        Assert.Equal("Failure", ObjMDI.cmdfailure.Text)
        Assert.Equal("Schedule", ObjMDI.cmdschedule.Text)
    End Sub

    <Fact>
    Public Sub FindNextANoGoesOnFromTheHighestAndStartsAtOne()
        Exec("delete from sent")
        Exec("delete from notsend")
        Exec("insert into sent values (41, '1', 'a', '01/02/2020 10:00:00 AM', 'Web', 'Web')")
        Exec("insert into sent values (7, '1', 'a', '01/02/2020 10:00:00 AM', 'Web', 'Web')")
        AutoNoDictionary.Clear()
        Assert.Equal(42, FindNextANo("sent"))
        Assert.Equal(43, FindNextANo("sent"))
        Assert.Equal(1, FindNextANo("notsend"))
    End Sub
End Class
