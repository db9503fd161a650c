Imports System.Data.SqlClient
Imports RedCorona.Net
Imports System.Web
Public Class MyHandler
    Inherits SubstitutingFileReader

    Public Overrides Function Process(ByVal server As HttpServer, ByVal request As RedCorona.Net.HttpRequest, ByVal response As RedCorona.Net.HttpResponse) As Boolean
        Try
            Dim Msg(), recstr As String
            Dim sTxt = request.Url
            Dim Url = sTxt.Replace("?", "=")
            recstr = Url.Replace("&", "=")
            Msg = recstr.Split("=")

            If Msg(0) = "" Then
                response.Content = ""
            ElseIf Msg(0) = "/favicon.ico" Then
                response.Content = ""
            Else

                ' The queue thread submits what queue mode put into ArrayListRequestQueue through the direct mode below.
                If QueueHttpMessage = True AndAlso Threading.Thread.CurrentThread IsNot thrProcessQ Then
                    Dim GrName, uname, upass As String
                    Dim cmd111, cmdgroup As SqlClient.SqlCommand
                    Dim drp111, drpgroup As SqlClient.SqlDataReader

                    uname = request.Query("username")
                    upass = request.Query("password")
                    GrName = request.Query("group")

                    If GrName <> "" And GrName <> Nothing Then
                        cmd111 = New SqlClient.SqlCommand("select CheckActive,Credit from UserManagement where UserName=@uname and UPassword=@upass ", con)
                        cmd111.Parameters.AddWithValue("@uname", If(uname, ""))
                        cmd111.Parameters.AddWithValue("@upass", If(upass, ""))
                        drp111 = cmd111.ExecuteReader
                        If drp111.Read Then
                            If drp111.GetValue(0) = False Then
                                response.Content = "User Deactivated"
                            ElseIf drp111.GetValue(1) <= 0 Then
                                response.Content = "Credit limit is over"
                            Else

                                cmdgroup = New SqlClient.SqlCommand("select groupname from groupmaster where groupname=@group", con)
                                cmdgroup.Parameters.AddWithValue("@group", If(GrName, ""))
                                drpgroup = cmdgroup.ExecuteReader
                                If drpgroup.Read Then
                                    If request.ToString <> "" Then
                                        ArrayListRequestQueue.Add(request)
                                        response.Content = "Success"
                                    Else
                                        response.Content = "Failed"
                                    End If
                                Else
                                    response.Content = "Group does not exist or deactivated."
                                End If
                                drpgroup.Close()

                            End If
                        Else
                            response.Content = "User Not Exist"
                        End If
                        drp111.Close()

                    Else

                        cmd111 = New SqlClient.SqlCommand("select CheckActive,Credit from UserManagement where UserName=@uname and UPassword=@upass ", con)
                        cmd111.Parameters.AddWithValue("@uname", If(uname, ""))
                        cmd111.Parameters.AddWithValue("@upass", If(upass, ""))
                        drp111 = cmd111.ExecuteReader
                        If drp111.Read Then
                            If drp111.GetValue(0) = False Then
                                response.Content = "User Deactivated"
                            ElseIf drp111.GetValue(1) <= 0 Then
                                response.Content = "Credit limit is over"
                            Else
                                If request.ToString <> "" Then
                                    ArrayListRequestQueue.Add(request)
                                    response.Content = "Success"
                                End If
                            End If
                        Else
                            response.Content = "User Not Exist"
                        End If
                        drp111.Close()
                    End If

                Else

                    Dim GrName, uname, upass, mnum, msg1 As String
                    Dim mobPriority As String
                    Dim Scheme, Rcredit, tel As Integer
                    Dim mbrks As Integer
                    Dim Cql As String
                    Dim cmd111, Cmd, chkreplycmd, cmdgroup, insertcmd As SqlClient.SqlCommand
                    Dim drp111, Dr, drpgroup As SqlClient.SqlDataReader

                    Dim booo As String = ""
                    Dim ANo As Integer = -1
                    Dim a2 As Integer = 0

                    uname = request.Query("username")
                    upass = request.Query("password")
                    mnum = request.Query("mobileno")
                    Scheme = CInt(request.Query("scheme"))
                    msg1 = request.Query("message")
                    GrName = request.Query("group")

                    msg1 = HttpUtility.UrlDecode(msg1)

                    If GrName <> "" And GrName <> Nothing Then

                        cmd111 = New SqlClient.SqlCommand("select CheckActive,Credit from UserManagement where UserName=@uname and UPassword=@upass ", con)
                        cmd111.Parameters.AddWithValue("@uname", If(uname, ""))
                        cmd111.Parameters.AddWithValue("@upass", If(upass, ""))
                        drp111 = cmd111.ExecuteReader
                        If drp111.Read Then
                            If drp111.GetValue(0) = False Then
                                response.Content = "User Deactivated"
                            ElseIf drp111.GetValue(1) <= 0 Then
                                response.Content = "Credit limit is over"
                            Else

                                cmdgroup = New SqlClient.SqlCommand("select groupname from groupmaster where groupname=@group", con)
                                cmdgroup.Parameters.AddWithValue("@group", If(GrName, ""))
                                drpgroup = cmdgroup.ExecuteReader
                                If drpgroup.Read Then

                                    Cmd = New SqlClient.SqlCommand("select distinct(mobileno) from contactmaster where groupname in (@group) and [active]='True'", con)
                                    Cmd.Parameters.AddWithValue("@group", If(GrName, ""))
                                    Dr = Cmd.ExecuteReader
                                    Dim ccc As String
                                    While Dr.Read
                                        ccc = Dr(0)
                                        GenerateSimple(ccc, msg1, 100)
                                    End While

                                    response.Content = "Group message submitted successfully."

                                    Dr.Close()
                                Else
                                    response.Content = "Group does not exist or deactivated."
                                End If
                                drpgroup.Close()

                            End If
                        Else
                            response.Content = "User Not Exist"

                        End If
                        drp111.Close()

                    Else

                        Cmd = New SqlClient.SqlCommand("select * from UserManagement where UserName=@uname and UPassword=@upass and Validity > '" & Date.Now.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "' and Credit > 0", con)
                        Cmd.Parameters.AddWithValue("@uname", If(uname, ""))
                        Cmd.Parameters.AddWithValue("@upass", If(upass, ""))

                        Dr = Cmd.ExecuteReader
                        If Dr.Read Then
                            If Dr.GetValue(4) = True Then

                                Try
                                    If request.Query("priority") = "" Then
                                        mobPriority = 1
                                    Else
                                        If Dr.GetValue(5) = "Flexible" Then
                                            mobPriority = request.Query("priority")
                                        Else
                                            mobPriority = Dr.GetValue(5)
                                        End If
                                    End If
                                Catch ex As Exception
                                    mobPriority = 1
                                End Try

                                Try
                                    If request.Query("scheme") = "" Then
                                        Scheme = 0
                                    Else
                                        Scheme = CInt(request.Query("scheme"))
                                    End If
                                Catch ex As Exception
                                    Scheme = 0
                                End Try

                                Dim Channel As String
                                Try
                                    If request.Query("channel") = "" Then
                                        Channel = "Any"
                                    Else
                                        If Dr.GetValue(6) = "Flexible" Then
                                            Channel = request.Query("channel")
                                        Else
                                            Channel = Dr.GetValue(6)
                                        End If
                                    End If
                                Catch ex As Exception
                                    Channel = "Any"
                                End Try

                                If Dr.GetValue(0) = uname Then
                                    If HttpUtility.UrlDecode(CStr(request.Query("mobileno"))).Contains(",") Then
                                        Dim ar() As String
                                        ar = HttpUtility.UrlDecode(CStr(request.Query("mobileno"))).Split(",")
                                        Dim d As Integer
                                        tel = ar.Length
                                        Rcredit = Dr.GetValue(3)
                                        If Rcredit < tel Then
                                            d = CInt(Dr.GetValue(3))
                                        Else
                                            d = ar.Length
                                        End If
                                        Dim icount1 As Integer = 1
                                        Dim oocount As Integer = 1
                                        For i As Integer = 0 To d - 1

                                            If ThruInternet = True Then

                                                Dim j As Integer
                                                j = Math.Ceiling(d / MobileRequest)
                                                If Scheme = 0 Then
                                                    If msg1.Length <= 160 Then
                                                        a2 = a2 + 1
                                                    ElseIf msg1.Length > 160 And msg1.Length <= 304 Then
                                                        a2 = a2 + 2
                                                    ElseIf msg1.Length > 304 And msg1.Length <= 456 Then
                                                        a2 = a2 + 3
                                                    ElseIf msg1.Length > 456 And msg1.Length <= 608 Then
                                                        a2 = a2 + 4
                                                    ElseIf msg1.Length > 608 And msg1.Length <= 760 Then
                                                        a2 = a2 + 5
                                                    ElseIf msg1.Length > 760 And msg1.Length <= 912 Then
                                                        a2 = a2 + 6
                                                    ElseIf msg1.Length > 912 And msg1.Length <= 1064 Then
                                                        a2 = a2 + 7
                                                    ElseIf msg1.Length > 1064 And msg1.Length <= 1216 Then
                                                        a2 = a2 + 8
                                                    ElseIf msg1.Length > 1216 And msg1.Length <= 1368 Then
                                                        a2 = a2 + 9
                                                    ElseIf msg1.Length > 1368 And msg1.Length <= 1520 Then
                                                        a2 = a2 + 10
                                                    ElseIf msg1.Length > 1520 And msg1.Length <= 1672 Then
                                                        a2 = a2 + 11
                                                    ElseIf msg1.Length > 1672 And msg1.Length <= 1824 Then
                                                        a2 = a2 + 12
                                                    ElseIf msg1.Length > 1824 And msg1.Length <= 1976 Then
                                                        a2 = a2 + 13
                                                    ElseIf msg1.Length > 1976 And msg1.Length <= 2128 Then
                                                        a2 = a2 + 14
                                                    ElseIf msg1.Length > 2128 And msg1.Length <= 2280 Then
                                                        a2 = a2 + 15
                                                    ElseIf msg1.Length > 2280 And msg1.Length <= 2432 Then
                                                        a2 = a2 + 16
                                                    End If
                                                ElseIf Scheme = 8 Then
                                                    If msg1.Length <= 70 Then
                                                        a2 = a2 + 1
                                                    ElseIf msg1.Length > 70 And msg1.Length <= 132 Then
                                                        a2 = a2 + 2
                                                    ElseIf msg1.Length > 132 And msg1.Length <= 198 Then
                                                        a2 = a2 + 3
                                                    ElseIf msg1.Length > 198 And msg1.Length <= 264 Then
                                                        a2 = a2 + 4
                                                    ElseIf msg1.Length > 264 And msg1.Length <= 330 Then
                                                        a2 = a2 + 5
                                                    ElseIf msg1.Length > 330 And msg1.Length <= 396 Then
                                                        a2 = a2 + 6
                                                    ElseIf msg1.Length > 396 And msg1.Length <= 462 Then
                                                        a2 = a2 + 7
                                                    ElseIf msg1.Length > 462 And msg1.Length <= 528 Then
                                                        a2 = a2 + 8
                                                    ElseIf msg1.Length > 528 And msg1.Length <= 594 Then
                                                        a2 = a2 + 9
                                                    ElseIf msg1.Length > 594 And msg1.Length <= 660 Then
                                                        a2 = a2 + 10
                                                    ElseIf msg1.Length > 660 And msg1.Length <= 726 Then
                                                        a2 = a2 + 11
                                                    ElseIf msg1.Length > 726 And msg1.Length <= 792 Then
                                                        a2 = a2 + 12
                                                    ElseIf msg1.Length > 792 And msg1.Length <= 858 Then
                                                        a2 = a2 + 13
                                                    ElseIf msg1.Length > 858 And msg1.Length <= 924 Then
                                                        a2 = a2 + 14
                                                    ElseIf msg1.Length > 924 And msg1.Length <= 990 Then
                                                        a2 = a2 + 15
                                                    ElseIf msg1.Length > 990 And msg1.Length <= 1056 Then
                                                        a2 = a2 + 16
                                                    End If
                                                End If

                                                If ChkPrependCode = True Then
                                                    ar(i) = PrependCntryCode(ar(i))
                                                End If
                                                If MobileFormat = "International" Then
                                                    ar(i) = PrependCntryCode(ar(i))
                                                End If

                                                If icount1 = 1 Then
                                                    mnum = ar(i)
                                                Else
                                                    mnum = mnum + "," + ar(i)
                                                End If
                                                If oocount = j Then
                                                    If i = d - 1 Then
                                                        MakeWebRequest(mnum, msg1)
                                                    End If
                                                Else
                                                    If icount1 >= MobileRequest Then
                                                        MakeWebRequest(mnum, msg1)
                                                        icount1 = 0
                                                        mnum = ""
                                                        oocount = oocount + 1
                                                    End If
                                                End If
                                                icount1 = icount1 + 1
                                            Else
                                                Try
                                                    mnum = ar(i)
                                                    If ChkPrependCode = True Then
                                                        mnum = PrependCntryCode(mnum)
                                                    End If
                                                    ANo = FindNextANo("outbox")
                                                    insertcmd = New SqlClient.SqlCommand("INSERT INTO Outbox VALUES(" & Val(ANo) & ",@mobileno,@message,'" & DateTime.Now.ToString("MM/dd/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "',@channel,@priority,'pending'," & Val(Scheme) & ")", con)
                                                    insertcmd.Parameters.AddWithValue("@mobileno", If(mnum, ""))
                                                    insertcmd.Parameters.AddWithValue("@message", If(msg1, ""))
                                                    insertcmd.Parameters.AddWithValue("@channel", If(Channel, ""))
                                                    insertcmd.Parameters.AddWithValue("@priority", If(mobPriority, ""))
                                                    insertcmd.ExecuteNonQuery()
                                                    If Scheme = 0 Then
                                                        If msg1.Length <= 160 Then
                                                            a2 = a2 + 1
                                                        ElseIf msg1.Length > 160 And msg1.Length <= 304 Then
                                                            a2 = a2 + 2
                                                        ElseIf msg1.Length > 304 And msg1.Length <= 456 Then
                                                            a2 = a2 + 3
                                                        ElseIf msg1.Length > 456 And msg1.Length <= 608 Then
                                                            a2 = a2 + 4
                                                        ElseIf msg1.Length > 608 And msg1.Length <= 760 Then
                                                            a2 = a2 + 5
                                                        ElseIf msg1.Length > 760 And msg1.Length <= 912 Then
                                                            a2 = a2 + 6
                                                        ElseIf msg1.Length > 912 And msg1.Length <= 1064 Then
                                                            a2 = a2 + 7
                                                        ElseIf msg1.Length > 1064 And msg1.Length <= 1216 Then
                                                            a2 = a2 + 8
                                                        ElseIf msg1.Length > 1216 And msg1.Length <= 1368 Then
                                                            a2 = a2 + 9
                                                        ElseIf msg1.Length > 1368 And msg1.Length <= 1520 Then
                                                            a2 = a2 + 10
                                                        ElseIf msg1.Length > 1520 And msg1.Length <= 1672 Then
                                                            a2 = a2 + 11
                                                        ElseIf msg1.Length > 1672 And msg1.Length <= 1824 Then
                                                            a2 = a2 + 12
                                                        ElseIf msg1.Length > 1824 And msg1.Length <= 1976 Then
                                                            a2 = a2 + 13
                                                        ElseIf msg1.Length > 1976 And msg1.Length <= 2128 Then
                                                            a2 = a2 + 14
                                                        ElseIf msg1.Length > 2128 And msg1.Length <= 2280 Then
                                                            a2 = a2 + 15
                                                        ElseIf msg1.Length > 2280 And msg1.Length <= 2432 Then
                                                            a2 = a2 + 16
                                                        End If
                                                    ElseIf Scheme = 8 Then
                                                        If msg1.Length <= 70 Then
                                                            a2 = a2 + 1
                                                        ElseIf msg1.Length > 70 And msg1.Length <= 132 Then
                                                            a2 = a2 + 2
                                                        ElseIf msg1.Length > 132 And msg1.Length <= 198 Then
                                                            a2 = a2 + 3
                                                        ElseIf msg1.Length > 198 And msg1.Length <= 264 Then
                                                            a2 = a2 + 4
                                                        ElseIf msg1.Length > 264 And msg1.Length <= 330 Then
                                                            a2 = a2 + 5
                                                        ElseIf msg1.Length > 330 And msg1.Length <= 396 Then
                                                            a2 = a2 + 6
                                                        ElseIf msg1.Length > 396 And msg1.Length <= 462 Then
                                                            a2 = a2 + 7
                                                        ElseIf msg1.Length > 462 And msg1.Length <= 528 Then
                                                            a2 = a2 + 8
                                                        ElseIf msg1.Length > 528 And msg1.Length <= 594 Then
                                                            a2 = a2 + 9
                                                        ElseIf msg1.Length > 594 And msg1.Length <= 660 Then
                                                            a2 = a2 + 10
                                                        ElseIf msg1.Length > 660 And msg1.Length <= 726 Then
                                                            a2 = a2 + 11
                                                        ElseIf msg1.Length > 726 And msg1.Length <= 792 Then
                                                            a2 = a2 + 12
                                                        ElseIf msg1.Length > 792 And msg1.Length <= 858 Then
                                                            a2 = a2 + 13
                                                        ElseIf msg1.Length > 858 And msg1.Length <= 924 Then
                                                            a2 = a2 + 14
                                                        ElseIf msg1.Length > 924 And msg1.Length <= 990 Then
                                                            a2 = a2 + 15
                                                        ElseIf msg1.Length > 990 And msg1.Length <= 1056 Then
                                                            a2 = a2 + 16
                                                        End If
                                                    End If
                                                Catch ex As Exception

                                                End Try
                                            End If


                                        Next
                                    Else
                                        tel = 1
                                        If ThruInternet = True Then

                                            If MobileFormat = "International" Then
                                                mnum = PrependCntryCode(mnum)
                                            End If
                                            If Scheme = 0 Then
                                                If msg1.Length <= 160 Then
                                                    a2 = a2 + 1
                                                ElseIf msg1.Length > 160 And msg1.Length <= 304 Then
                                                    a2 = a2 + 2
                                                ElseIf msg1.Length > 304 And msg1.Length <= 456 Then
                                                    a2 = a2 + 3
                                                ElseIf msg1.Length > 456 And msg1.Length <= 608 Then
                                                    a2 = a2 + 4
                                                ElseIf msg1.Length > 608 And msg1.Length <= 760 Then
                                                    a2 = a2 + 5
                                                ElseIf msg1.Length > 760 And msg1.Length <= 912 Then
                                                    a2 = a2 + 6
                                                ElseIf msg1.Length > 912 And msg1.Length <= 1064 Then
                                                    a2 = a2 + 7
                                                ElseIf msg1.Length > 1064 And msg1.Length <= 1216 Then
                                                    a2 = a2 + 8
                                                ElseIf msg1.Length > 1216 And msg1.Length <= 1368 Then
                                                    a2 = a2 + 9
                                                ElseIf msg1.Length > 1368 And msg1.Length <= 1520 Then
                                                    a2 = a2 + 10
                                                ElseIf msg1.Length > 1520 And msg1.Length <= 1672 Then
                                                    a2 = a2 + 11
                                                ElseIf msg1.Length > 1672 And msg1.Length <= 1824 Then
                                                    a2 = a2 + 12
                                                ElseIf msg1.Length > 1824 And msg1.Length <= 1976 Then
                                                    a2 = a2 + 13
                                                ElseIf msg1.Length > 1976 And msg1.Length <= 2128 Then
                                                    a2 = a2 + 14
                                                ElseIf msg1.Length > 2128 And msg1.Length <= 2280 Then
                                                    a2 = a2 + 15
                                                ElseIf msg1.Length > 2280 And msg1.Length <= 2432 Then
                                                    a2 = a2 + 16
                                                End If
                                            ElseIf Scheme = 8 Then
                                                If msg1.Length <= 70 Then
                                                    a2 = a2 + 1
                                                ElseIf msg1.Length > 70 And msg1.Length <= 132 Then
                                                    a2 = a2 + 2
                                                ElseIf msg1.Length > 132 And msg1.Length <= 198 Then
                                                    a2 = a2 + 3
                                                ElseIf msg1.Length > 198 And msg1.Length <= 264 Then
                                                    a2 = a2 + 4
                                                ElseIf msg1.Length > 264 And msg1.Length <= 330 Then
                                                    a2 = a2 + 5
                                                ElseIf msg1.Length > 330 And msg1.Length <= 396 Then
                                                    a2 = a2 + 6
                                                ElseIf msg1.Length > 396 And msg1.Length <= 462 Then
                                                    a2 = a2 + 7
                                                ElseIf msg1.Length > 462 And msg1.Length <= 528 Then
                                                    a2 = a2 + 8
                                                ElseIf msg1.Length > 528 And msg1.Length <= 594 Then
                                                    a2 = a2 + 9
                                                ElseIf msg1.Length > 594 And msg1.Length <= 660 Then
                                                    a2 = a2 + 10
                                                ElseIf msg1.Length > 660 And msg1.Length <= 726 Then
                                                    a2 = a2 + 11
                                                ElseIf msg1.Length > 726 And msg1.Length <= 792 Then
                                                    a2 = a2 + 12
                                                ElseIf msg1.Length > 792 And msg1.Length <= 858 Then
                                                    a2 = a2 + 13
                                                ElseIf msg1.Length > 858 And msg1.Length <= 924 Then
                                                    a2 = a2 + 14
                                                ElseIf msg1.Length > 924 And msg1.Length <= 990 Then
                                                    a2 = a2 + 15
                                                ElseIf msg1.Length > 990 And msg1.Length <= 1056 Then
                                                    a2 = a2 + 16
                                                End If
                                            End If

                                            If ChkPrependCode = True Then
                                                mnum = PrependCntryCode(mnum)
                                            End If

                                            MakeWebRequest(mnum, msg1)
                                        Else
                                            Try

                                                If ChkPrependCode = True Then
                                                    mnum = PrependCntryCode(mnum)
                                                End If

                                                ANo = FindNextANo("outbox")
                                                insertcmd = New SqlClient.SqlCommand("INSERT INTO Outbox VALUES(" & Val(ANo) & ",@mobileno,@message,'" & DateTime.Now.ToString("MM/dd/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "',@channel,@priority,'pending'," & Val(Scheme) & ")", con)
                                                insertcmd.Parameters.AddWithValue("@mobileno", If(mnum, ""))
                                                insertcmd.Parameters.AddWithValue("@message", If(msg1, ""))
                                                insertcmd.Parameters.AddWithValue("@channel", If(Channel, ""))
                                                insertcmd.Parameters.AddWithValue("@priority", If(mobPriority, ""))
                                                insertcmd.ExecuteNonQuery()
                                                If Scheme = 0 Then
                                                    If msg1.Length <= 160 Then
                                                        a2 = a2 + 1
                                                    ElseIf msg1.Length > 160 And msg1.Length <= 304 Then
                                                        a2 = a2 + 2
                                                    ElseIf msg1.Length > 304 And msg1.Length <= 456 Then
                                                        a2 = a2 + 3
                                                    ElseIf msg1.Length > 456 And msg1.Length <= 608 Then
                                                        a2 = a2 + 4
                                                    ElseIf msg1.Length > 608 And msg1.Length <= 760 Then
                                                        a2 = a2 + 5
                                                    ElseIf msg1.Length > 760 And msg1.Length <= 912 Then
                                                        a2 = a2 + 6
                                                    ElseIf msg1.Length > 912 And msg1.Length <= 1064 Then
                                                        a2 = a2 + 7
                                                    ElseIf msg1.Length > 1064 And msg1.Length <= 1216 Then
                                                        a2 = a2 + 8
                                                    ElseIf msg1.Length > 1216 And msg1.Length <= 1368 Then
                                                        a2 = a2 + 9
                                                    ElseIf msg1.Length > 1368 And msg1.Length <= 1520 Then
                                                        a2 = a2 + 10
                                                    ElseIf msg1.Length > 1520 And msg1.Length <= 1672 Then
                                                        a2 = a2 + 11
                                                    ElseIf msg1.Length > 1672 And msg1.Length <= 1824 Then
                                                        a2 = a2 + 12
                                                    ElseIf msg1.Length > 1824 And msg1.Length <= 1976 Then
                                                        a2 = a2 + 13
                                                    ElseIf msg1.Length > 1976 And msg1.Length <= 2128 Then
                                                        a2 = a2 + 14
                                                    ElseIf msg1.Length > 2128 And msg1.Length <= 2280 Then
                                                        a2 = a2 + 15
                                                    ElseIf msg1.Length > 2280 And msg1.Length <= 2432 Then
                                                        a2 = a2 + 16
                                                    End If
                                                ElseIf Scheme = 8 Then
                                                    If msg1.Length <= 70 Then
                                                        a2 = a2 + 1
                                                    ElseIf msg1.Length > 70 And msg1.Length <= 132 Then
                                                        a2 = a2 + 2
                                                    ElseIf msg1.Length > 132 And msg1.Length <= 198 Then
                                                        a2 = a2 + 3
                                                    ElseIf msg1.Length > 198 And msg1.Length <= 264 Then
                                                        a2 = a2 + 4
                                                    ElseIf msg1.Length > 264 And msg1.Length <= 330 Then
                                                        a2 = a2 + 5
                                                    ElseIf msg1.Length > 330 And msg1.Length <= 396 Then
                                                        a2 = a2 + 6
                                                    ElseIf msg1.Length > 396 And msg1.Length <= 462 Then
                                                        a2 = a2 + 7
                                                    ElseIf msg1.Length > 462 And msg1.Length <= 528 Then
                                                        a2 = a2 + 8
                                                    ElseIf msg1.Length > 528 And msg1.Length <= 594 Then
                                                        a2 = a2 + 9
                                                    ElseIf msg1.Length > 594 And msg1.Length <= 660 Then
                                                        a2 = a2 + 10
                                                    ElseIf msg1.Length > 660 And msg1.Length <= 726 Then
                                                        a2 = a2 + 11
                                                    ElseIf msg1.Length > 726 And msg1.Length <= 792 Then
                                                        a2 = a2 + 12
                                                    ElseIf msg1.Length > 792 And msg1.Length <= 858 Then
                                                        a2 = a2 + 13
                                                    ElseIf msg1.Length > 858 And msg1.Length <= 924 Then
                                                        a2 = a2 + 14
                                                    ElseIf msg1.Length > 924 And msg1.Length <= 990 Then
                                                        a2 = a2 + 15
                                                    ElseIf msg1.Length > 990 And msg1.Length <= 1056 Then
                                                        a2 = a2 + 16
                                                    End If
                                                End If
                                            Catch ex As Exception
                                                ' Nothing was queued or charged: the error reply goes out instead of success.
                                                Throw
                                            End Try
                                        End If


                                    End If
                                    mbrks = Dr.GetValue(3)
                                    Cql = "UPDATE UserManagement SET Credit='" & Val(mbrks - a2) & "' WHERE UserName=@uname"
                                    Cmd = New SqlClient.SqlCommand(Cql, con)
                                    Cmd.Parameters.AddWithValue("@uname", If(uname, ""))
                                    Cmd.ExecuteNonQuery()
                                    response.Content = "Submitted Successfully..."
                                End If
                            Else
                                response.Content = "InActive User"
                            End If
                            Dr.Close()
                        Else
                            Dr.Close()
                            Cmd = New SqlClient.SqlCommand("select * from UserManagement where UserName=@uname and UPassword=@upass", con)
                            Cmd.Parameters.AddWithValue("@uname", If(uname, ""))
                            Cmd.Parameters.AddWithValue("@upass", If(upass, ""))
                            Dr = Cmd.ExecuteReader
                            If Dr.Read Then
                                If Dr.GetValue(0) = uname And Dr.GetValue(1) = upass Then
                                    If Not Dr.GetValue(2) > Now.ToShortDateString Then
                                        booo = "Your Validity is Expired"

                                        chkreplycmd = New SqlClient.SqlCommand("Update UserManagement SET CheckActive='False' WHERE UserName=@uname", con)
                                        chkreplycmd.Parameters.AddWithValue("@uname", If(uname, ""))
                                        chkreplycmd.ExecuteNonQuery()
                                        chkreplycmd.Dispose()


                                    End If
                                    If Not Dr.GetValue(3) > 0 Then
                                        booo = "Your SMS Credit Is 0"

                                        chkreplycmd = New SqlClient.SqlCommand("Update UserManagement SET CheckActive='False' WHERE UserName=@uname", con)
                                        chkreplycmd.Parameters.AddWithValue("@uname", If(uname, ""))
                                        chkreplycmd.ExecuteNonQuery()
                                        chkreplycmd.Dispose()

                                    End If
                                    response.Content = booo
                                End If
                            Else
                                response.Content = "Username and Password not Valid"
                            End If
                            Dr.Close()

                        End If

                    End If
                End If
            End If


            Return True
        Catch ex As Exception
            response.Content = ""
            Return True
        End Try

    End Function


End Class
