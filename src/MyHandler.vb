Imports System.Data.SqlClient
Imports RedCorona.Net
Imports System.Web
''' <summary>
''' Handles one HTTP request per call to Process. It authenticates a user against UserManagement
''' using the query-string username and password, then either stores the request object or delivers
''' the message at once, and writes the outcome text into response.Content. Every SQL command here
''' runs on the one connection con, and the behaviour is steered by the settings QueueHttpMessage,
''' ThruInternet, MobileRequest, MobileFormat and ChkPrependCode.
''' </summary>
Public Class MyHandler
    Inherits SubstitutingFileReader

    ''' <summary>
    ''' Every path returns True. Normal completion reaches the Return at the end of the Try, and any
    ''' exception, including one rethrown from an inner block, lands in the outer Catch, which also
    ''' returns True. The Boolean therefore says nothing about success; only response.Content
    ''' carries the outcome.
    ''' </summary>
    Public Overrides Function Process(ByVal server As HttpServer, ByVal request As RedCorona.Net.HttpRequest, ByVal response As RedCorona.Net.HttpResponse) As Boolean
        Try
            Dim Msg(), recstr As String
            ' Turning every ? and & into = lets a single Split cut the URL at all three
            ' separators, so Msg(0) is the text before the first ?, & or =. Example:
            ' "/send?username=a&password=b" becomes "/send=username=a=password=b", and Msg(0) is
            ' "/send". No other element of Msg is used; parameters are read through request.Query
            ' instead.
            recstr = request.Url.Replace("?", "=").Replace("&", "=")
            Msg = recstr.Split("=")

            ' An empty leading segment, as for a URL that is empty or starts with "?", gets an
            ' empty reply and causes no database work.
            If Msg(0) = "" Then
                response.Content = ""
            ElseIf Msg(0) = "/favicon.ico" Then
                ' Favicon requests get empty content, so they never reach the user lookups.
                response.Content = ""
            Else

                ' The queue thread submits what queue mode put into ArrayListRequestQueue through the direct mode below.
                If QueueHttpMessage = True AndAlso Threading.Thread.CurrentThread IsNot thrProcessQ Then
                    ' Queue mode only checks the user, and the group when one is given, and then
                    ' stores the request object. Nothing is delivered and no credit is deducted on
                    ' this pass; deduction happens only in the direct-mode code further down.
                    Dim GrName, uname, upass As String
                    Dim cmduser, cmdgroup As SqlClient.SqlCommand
                    Dim drpuser, drpgroup As SqlClient.SqlDataReader

                    ' A missing value is coalesced to "" when it is bound below, so each SQL
                    ' parameter always carries a value.
                    uname = request.Query("username")
                    upass = request.Query("password")
                    GrName = request.Query("group")

                    ' In Visual Basic a Nothing string compares equal to "", so this branch is
                    ' taken only for a non-empty group parameter. A missing group falls through to
                    ' the user-only check in the Else branch.
                    If GrName <> "" And GrName <> Nothing Then
                        ' Columns come back in select order, with CheckActive at index 0 and
                        ' Credit at index 1; the checks below read them by position. A row exists
                        ' only when both the name and the password match the bound values.
                        cmduser = New SqlClient.SqlCommand("select CheckActive,Credit from UserManagement where UserName=@uname and UPassword=@upass ", con)
                        cmduser.Parameters.AddWithValue("@uname", If(uname, ""))
                        cmduser.Parameters.AddWithValue("@upass", If(upass, ""))
                        drpuser = cmduser.ExecuteReader
                        If drpuser.Read Then
                            ' The checks run in order. An inactive user is refused before credit
                            ' is looked at, so a deactivated user who still has credit gets "User
                            ' Deactivated". A credit of zero or less is refused next.
                            If drpuser.GetValue(0) = False Then
                                response.Content = "User Deactivated"
                            ElseIf drpuser.GetValue(1) <= 0 Then
                                response.Content = "Credit limit is over"
                            Else

                                ' The group must exist in groupmaster under exactly this name;
                                ' only then is the request stored.
                                cmdgroup = New SqlClient.SqlCommand("select groupname from groupmaster where groupname=@group", con)
                                cmdgroup.Parameters.AddWithValue("@group", If(GrName, ""))
                                drpgroup = cmdgroup.ExecuteReader
                                If drpgroup.Read Then
                                    ' The request is stored only when its string form is
                                    ' non-empty; otherwise the reply is "Failed" and nothing is
                                    ' added.
                                    If request.ToString <> "" Then
                                        ' The request object itself is stored, not its parameters,
                                        ' so the later direct-mode pass reads its query values
                                        ' from this same object.
                                        ArrayListRequestQueue.Add(request)
                                        response.Content = "Success"
                                    Else
                                        response.Content = "Failed"
                                    End If
                                Else
                                    response.Content = "Group does not exist or deactivated."
                                End If
                                ' This close covers both the found and the not-found outcomes. The
                                ' group reader is opened only after the user has passed both
                                ' checks.
                                drpgroup.Close()

                            End If
                        Else
                            response.Content = "User Not Exist"
                        End If
                        ' The user reader is closed on every outcome of the group branch, once
                        ' Read has been called, whether or not a row was found.
                        drpuser.Close()

                    Else

                        ' Without a group the same user check runs, and a passing user is stored
                        ' straight away with no group lookup.
                        cmduser = New SqlClient.SqlCommand("select CheckActive,Credit from UserManagement where UserName=@uname and UPassword=@upass ", con)
                        cmduser.Parameters.AddWithValue("@uname", If(uname, ""))
                        cmduser.Parameters.AddWithValue("@upass", If(upass, ""))
                        drpuser = cmduser.ExecuteReader
                        If drpuser.Read Then
                            If drpuser.GetValue(0) = False Then
                                response.Content = "User Deactivated"
                            ElseIf drpuser.GetValue(1) <= 0 Then
                                response.Content = "Credit limit is over"
                            Else
                                ' There is no "Failed" reply here, unlike the group branch: an
                                ' empty string form leaves response.Content unassigned by this
                                ' handler.
                                If request.ToString <> "" Then
                                    ArrayListRequestQueue.Add(request)
                                    response.Content = "Success"
                                End If
                            End If
                        Else
                            response.Content = "User Not Exist"
                        End If
                        drpuser.Close()
                    End If

                Else

                    ' Direct mode does the actual delivery. Group messages go to GenerateSimple
                    ' once per contact. Single-user messages go either to MakeWebRequest or into
                    ' the Outbox table. Only the single-user path deducts credit.
                    Dim GrName, uname, upass, mnum, msg1 As String
                    Dim mobPriority As String
                    Dim Scheme, Rcredit, tel As Integer
                    Dim credit As Integer
                    Dim sql As String
                    Dim cmduser, Cmd, chkreplycmd, cmdgroup, insertcmd As SqlClient.SqlCommand
                    Dim drpuser, Dr, drpgroup As SqlClient.SqlDataReader

                    ' reply stays "" unless the expiry or zero-credit check in the fallback lookup
                    ' sets it.
                    Dim reply As String = ""
                    ' ANo holds -1 until FindNextANo supplies an id just before each Outbox
                    ' insert.
                    Dim ANo As Integer = -1
                    ' usedCredit adds up the charge for every recipient in this request. It is
                    ' subtracted from the balance once, after all sending is done.
                    Dim usedCredit As Integer = 0

                    uname = request.Query("username")
                    upass = request.Query("password")
                    mnum = request.Query("mobileno")
                    ' CInt throws on an empty or non-numeric value. That exception reaches the
                    ' outer Catch and yields an empty reply before the guarded re-read of scheme
                    ' further down is reached.
                    Scheme = CInt(request.Query("scheme"))
                    msg1 = request.Query("message")
                    GrName = request.Query("group")

                    ' The message is decoded once here, so the credit tiers below measure the
                    ' decoded length. For example, "a%20b" becomes "a b", which counts as 3
                    ' characters.
                    msg1 = HttpUtility.UrlDecode(msg1)

                    ' The group path repeats the same user and group checks as queue mode, but
                    ' then sends to each contact instead of storing the request.
                    If GrName <> "" And GrName <> Nothing Then

                        cmduser = New SqlClient.SqlCommand("select CheckActive,Credit from UserManagement where UserName=@uname and UPassword=@upass ", con)
                        cmduser.Parameters.AddWithValue("@uname", If(uname, ""))
                        cmduser.Parameters.AddWithValue("@upass", If(upass, ""))
                        drpuser = cmduser.ExecuteReader
                        If drpuser.Read Then
                            If drpuser.GetValue(0) = False Then
                                response.Content = "User Deactivated"
                            ElseIf drpuser.GetValue(1) <= 0 Then
                                response.Content = "Credit limit is over"
                            Else

                                cmdgroup = New SqlClient.SqlCommand("select groupname from groupmaster where groupname=@group", con)
                                cmdgroup.Parameters.AddWithValue("@group", If(GrName, ""))
                                drpgroup = cmdgroup.ExecuteReader
                                If drpgroup.Read Then

                                    ' "IN (@group)" holds a single bound value, so it acts as
                                    ' equality on groupname. DISTINCT gives each number once even
                                    ' if the group lists it twice, and only rows whose active
                                    ' column is 'True' are returned.
                                    Cmd = New SqlClient.SqlCommand("select distinct(mobileno) from contactmaster where groupname in (@group) and [active]='True'", con)
                                    Cmd.Parameters.AddWithValue("@group", If(GrName, ""))
                                    Dr = Cmd.ExecuteReader
                                    Dim mobileno As String
                                    While Dr.Read
                                        mobileno = Dr(0)
                                        ' Each contact gets its own GenerateSimple call with the
                                        ' decoded message and the fixed value 100. An exception
                                        ' from any call ends the loop and reaches the outer Catch,
                                        ' which empties the reply; calls already made are not
                                        ' undone here.
                                        GenerateSimple(mobileno, msg1, 100)
                                    End While

                                    ' The success text is set after the loop, even when the group
                                    ' has no active contacts and nothing was generated. Credit was
                                    ' checked above, but no Credit update happens on this path.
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
                        drpuser.Close()

                    Else

                        ' A row comes back only for a user whose Validity is later than today
                        ' (compared against an MM/dd/yyyy literal) and whose Credit is positive.
                        ' Any other failure is diagnosed by the second lookup in the Else branch.
                        ' Because of select *, the code reads columns by position: 0 user name, 1
                        ' password, 2 validity, 3 credit, 4 active flag, 5 priority setting, 6
                        ' channel setting. The column order of UserManagement must therefore stay
                        ' as it is.
                        Cmd = New SqlClient.SqlCommand("select * from UserManagement where UserName=@uname and UPassword=@upass and Validity > '" & Date.Now.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "' and Credit > 0", con)
                        Cmd.Parameters.AddWithValue("@uname", If(uname, ""))
                        Cmd.Parameters.AddWithValue("@upass", If(upass, ""))

                        Dr = Cmd.ExecuteReader
                        If Dr.Read Then
                            ' Column 4 must be True before anything is sent; otherwise the reply
                            ' is "InActive User" and credit is untouched.
                            If Dr.GetValue(4) = True Then

                                Try
                                    ' Priority is resolved as follows. With no priority parameter
                                    ' it is 1. With one, a column 5 value of "Flexible" lets the
                                    ' caller's value through, and any other stored value overrides
                                    ' the caller. Any exception, such as a stored value that
                                    ' cannot be compared, falls back to 1.
                                    If request.Query("priority") = "" Then
                                        ' The Integer 1 is converted to the string "1" because
                                        ' mobPriority is a String.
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

                                ' Scheme is read again with a fallback of 0 for an empty or
                                ' unconvertible value. Only schemes 0 and 8 have credit tiers
                                ' below; any other scheme is still processed but adds nothing to
                                ' usedCredit.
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
                                    ' Channel follows the same rule as priority. A missing
                                    ' parameter gives "Any", a column 6 value of "Flexible"
                                    ' accepts the caller's channel, and anything else forces the
                                    ' stored channel. An exception also gives "Any".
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

                                ' Column 0 must equal the requested name as a string. If it does
                                ' not, nothing is sent, credit is untouched and no reply text is
                                ' assigned.
                                If Dr.GetValue(0) = uname Then
                                    ' A comma in the decoded mobileno parameter selects the
                                    ' multi-recipient path. A number without a comma takes the
                                    ' Else branch, using mnum as it was first read.
                                    If HttpUtility.UrlDecode(CStr(request.Query("mobileno"))).Contains(",") Then
                                        Dim ar() As String
                                        ar = HttpUtility.UrlDecode(CStr(request.Query("mobileno"))).Split(",")
                                        Dim d As Integer
                                        ' The number of recipients processed, d, is the smaller of
                                        ' the recipient count and the current credit. Example:
                                        ' credit 3 with five numbers gives d = 3, so only the
                                        ' first three numbers are used; credit 10 with five
                                        ' numbers gives d = 5.
                                        tel = ar.Length
                                        Rcredit = Dr.GetValue(3)
                                        If Rcredit < tel Then
                                            d = CInt(Dr.GetValue(3))
                                        Else
                                            d = ar.Length
                                        End If
                                        ' batchCount is the 1-based position of the next number
                                        ' within the current batch, and batchNo is the batch being
                                        ' filled. Both matter only on the ThruInternet route.
                                        Dim batchCount As Integer = 1
                                        Dim batchNo As Integer = 1
                                        For i As Integer = 0 To d - 1

                                            ' ThruInternet decides the route. When it is True,
                                            ' numbers are joined into comma-separated batches for
                                            ' MakeWebRequest; otherwise each number becomes its
                                            ' own pending Outbox row.
                                            If ThruInternet = True Then

                                                Dim batches As Integer
                                                ' "/" is floating-point division, so Ceiling rounds
                                                ' a partial batch up: d = 5 with MobileRequest = 2
                                                ' gives 2.5, so batches = 3. The value is the same
                                                ' on every pass of the loop.
                                                batches = Math.Ceiling(d / MobileRequest)
                                                ' Charge per recipient under scheme 0: up to 160
                                                ' characters costs 1, and each further 152
                                                ' characters adds 1. For example, 200 characters
                                                ' costs 2 and 305 costs 3, up to 16 at 2432
                                                ' characters. Longer messages match no branch and
                                                ' add nothing.
                                                If Scheme = 0 Then
                                                    If msg1.Length <= 160 Then
                                                        usedCredit = usedCredit + 1
                                                    ElseIf msg1.Length > 160 And msg1.Length <= 304 Then
                                                        usedCredit = usedCredit + 2
                                                    ElseIf msg1.Length > 304 And msg1.Length <= 456 Then
                                                        usedCredit = usedCredit + 3
                                                    ElseIf msg1.Length > 456 And msg1.Length <= 608 Then
                                                        usedCredit = usedCredit + 4
                                                    ElseIf msg1.Length > 608 And msg1.Length <= 760 Then
                                                        usedCredit = usedCredit + 5
                                                    ElseIf msg1.Length > 760 And msg1.Length <= 912 Then
                                                        usedCredit = usedCredit + 6
                                                    ElseIf msg1.Length > 912 And msg1.Length <= 1064 Then
                                                        usedCredit = usedCredit + 7
                                                    ElseIf msg1.Length > 1064 And msg1.Length <= 1216 Then
                                                        usedCredit = usedCredit + 8
                                                    ElseIf msg1.Length > 1216 And msg1.Length <= 1368 Then
                                                        usedCredit = usedCredit + 9
                                                    ElseIf msg1.Length > 1368 And msg1.Length <= 1520 Then
                                                        usedCredit = usedCredit + 10
                                                    ElseIf msg1.Length > 1520 And msg1.Length <= 1672 Then
                                                        usedCredit = usedCredit + 11
                                                    ElseIf msg1.Length > 1672 And msg1.Length <= 1824 Then
                                                        usedCredit = usedCredit + 12
                                                    ElseIf msg1.Length > 1824 And msg1.Length <= 1976 Then
                                                        usedCredit = usedCredit + 13
                                                    ElseIf msg1.Length > 1976 And msg1.Length <= 2128 Then
                                                        usedCredit = usedCredit + 14
                                                    ElseIf msg1.Length > 2128 And msg1.Length <= 2280 Then
                                                        usedCredit = usedCredit + 15
                                                    ElseIf msg1.Length > 2280 And msg1.Length <= 2432 Then
                                                        usedCredit = usedCredit + 16
                                                    End If
                                                ElseIf Scheme = 8 Then
                                                    ' Scheme 8 uses smaller tiers. Up to 70 characters
                                                    ' costs 1 and up to 132 costs 2; after that, each
                                                    ' further 66 characters adds 1. For example, 100
                                                    ' characters costs 2 and 150 costs 3, up to 16 at
                                                    ' 1056 characters; longer messages add nothing.
                                                    If msg1.Length <= 70 Then
                                                        usedCredit = usedCredit + 1
                                                    ElseIf msg1.Length > 70 And msg1.Length <= 132 Then
                                                        usedCredit = usedCredit + 2
                                                    ElseIf msg1.Length > 132 And msg1.Length <= 198 Then
                                                        usedCredit = usedCredit + 3
                                                    ElseIf msg1.Length > 198 And msg1.Length <= 264 Then
                                                        usedCredit = usedCredit + 4
                                                    ElseIf msg1.Length > 264 And msg1.Length <= 330 Then
                                                        usedCredit = usedCredit + 5
                                                    ElseIf msg1.Length > 330 And msg1.Length <= 396 Then
                                                        usedCredit = usedCredit + 6
                                                    ElseIf msg1.Length > 396 And msg1.Length <= 462 Then
                                                        usedCredit = usedCredit + 7
                                                    ElseIf msg1.Length > 462 And msg1.Length <= 528 Then
                                                        usedCredit = usedCredit + 8
                                                    ElseIf msg1.Length > 528 And msg1.Length <= 594 Then
                                                        usedCredit = usedCredit + 9
                                                    ElseIf msg1.Length > 594 And msg1.Length <= 660 Then
                                                        usedCredit = usedCredit + 10
                                                    ElseIf msg1.Length > 660 And msg1.Length <= 726 Then
                                                        usedCredit = usedCredit + 11
                                                    ElseIf msg1.Length > 726 And msg1.Length <= 792 Then
                                                        usedCredit = usedCredit + 12
                                                    ElseIf msg1.Length > 792 And msg1.Length <= 858 Then
                                                        usedCredit = usedCredit + 13
                                                    ElseIf msg1.Length > 858 And msg1.Length <= 924 Then
                                                        usedCredit = usedCredit + 14
                                                    ElseIf msg1.Length > 924 And msg1.Length <= 990 Then
                                                        usedCredit = usedCredit + 15
                                                    ElseIf msg1.Length > 990 And msg1.Length <= 1056 Then
                                                        usedCredit = usedCredit + 16
                                                    End If
                                                End If

                                                ' The two settings are checked independently, so
                                                ' when ChkPrependCode is True and MobileFormat is
                                                ' "International", PrependCntryCode is applied twice
                                                ' to the same number.
                                                If ChkPrependCode = True Then
                                                    ar(i) = PrependCntryCode(ar(i))
                                                End If
                                                If MobileFormat = "International" Then
                                                    ar(i) = PrependCntryCode(ar(i))
                                                End If

                                                ' A batchCount of 1 starts a fresh batch by
                                                ' overwriting mnum, which also discards the raw
                                                ' mobileno value read earlier. Later numbers in the
                                                ' batch are appended after a comma.
                                                If batchCount = 1 Then
                                                    mnum = ar(i)
                                                Else
                                                    mnum = mnum + "," + ar(i)
                                                End If
                                                ' In the last batch the size check is skipped and
                                                ' the send waits for the final index, so the
                                                ' remainder goes out however small it is. Trace with
                                                ' d = 5 and MobileRequest = 2: "n0,n1" is sent at i
                                                ' = 1, "n2,n3" at i = 3, and batch 3 holds only n4,
                                                ' which is sent at i = 4.
                                                If batchNo = batches Then
                                                    If i = d - 1 Then
                                                        MakeWebRequest(mnum, msg1)
                                                    End If
                                                Else
                                                    ' Resetting batchCount to 0 works together with the
                                                    ' increment below: the next number sees 1 and so
                                                    ' starts a new batch.
                                                    If batchCount >= MobileRequest Then
                                                        MakeWebRequest(mnum, msg1)
                                                        batchCount = 0
                                                        mnum = ""
                                                        batchNo = batchNo + 1
                                                    End If
                                                End If
                                                batchCount = batchCount + 1
                                            Else
                                                ' Each number has its own Try with an empty Catch,
                                                ' so a failing number is skipped and the loop
                                                ' carries on. Because the charge is added only after
                                                ' ExecuteNonQuery, a failed insert costs nothing.
                                                ' ChkPrependCode applies on this route, but
                                                ' MobileFormat does not.
                                                Try
                                                    mnum = ar(i)
                                                    If ChkPrependCode = True Then
                                                        mnum = PrependCntryCode(mnum)
                                                    End If
                                                    ' FindNextANo is called afresh for each number, and
                                                    ' its result is written as the row's first value.
                                                    ANo = FindNextANo("outbox")
                                                    ' The INSERT names no columns, so the values must
                                                    ' match the Outbox column order: id, number,
                                                    ' message, timestamp as invariant MM/dd/yyyy
                                                    ' hh:mm:ss tt text, channel, priority, status
                                                    ' 'pending', scheme.
                                                    insertcmd = New SqlClient.SqlCommand("INSERT INTO Outbox VALUES(" & ANo & ",@mobileno,@message,'" & DateTime.Now.ToString("MM/dd/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "',@channel,@priority,'pending'," & Scheme & ")", con)
                                                    insertcmd.Parameters.AddWithValue("@mobileno", If(mnum, ""))
                                                    insertcmd.Parameters.AddWithValue("@message", If(msg1, ""))
                                                    insertcmd.Parameters.AddWithValue("@channel", If(Channel, ""))
                                                    insertcmd.Parameters.AddWithValue("@priority", If(mobPriority, ""))
                                                    insertcmd.ExecuteNonQuery()
                                                    ' The same tiers as the batch route apply, charged
                                                    ' once per inserted row.
                                                    If Scheme = 0 Then
                                                        If msg1.Length <= 160 Then
                                                            usedCredit = usedCredit + 1
                                                        ElseIf msg1.Length > 160 And msg1.Length <= 304 Then
                                                            usedCredit = usedCredit + 2
                                                        ElseIf msg1.Length > 304 And msg1.Length <= 456 Then
                                                            usedCredit = usedCredit + 3
                                                        ElseIf msg1.Length > 456 And msg1.Length <= 608 Then
                                                            usedCredit = usedCredit + 4
                                                        ElseIf msg1.Length > 608 And msg1.Length <= 760 Then
                                                            usedCredit = usedCredit + 5
                                                        ElseIf msg1.Length > 760 And msg1.Length <= 912 Then
                                                            usedCredit = usedCredit + 6
                                                        ElseIf msg1.Length > 912 And msg1.Length <= 1064 Then
                                                            usedCredit = usedCredit + 7
                                                        ElseIf msg1.Length > 1064 And msg1.Length <= 1216 Then
                                                            usedCredit = usedCredit + 8
                                                        ElseIf msg1.Length > 1216 And msg1.Length <= 1368 Then
                                                            usedCredit = usedCredit + 9
                                                        ElseIf msg1.Length > 1368 And msg1.Length <= 1520 Then
                                                            usedCredit = usedCredit + 10
                                                        ElseIf msg1.Length > 1520 And msg1.Length <= 1672 Then
                                                            usedCredit = usedCredit + 11
                                                        ElseIf msg1.Length > 1672 And msg1.Length <= 1824 Then
                                                            usedCredit = usedCredit + 12
                                                        ElseIf msg1.Length > 1824 And msg1.Length <= 1976 Then
                                                            usedCredit = usedCredit + 13
                                                        ElseIf msg1.Length > 1976 And msg1.Length <= 2128 Then
                                                            usedCredit = usedCredit + 14
                                                        ElseIf msg1.Length > 2128 And msg1.Length <= 2280 Then
                                                            usedCredit = usedCredit + 15
                                                        ElseIf msg1.Length > 2280 And msg1.Length <= 2432 Then
                                                            usedCredit = usedCredit + 16
                                                        End If
                                                    ElseIf Scheme = 8 Then
                                                        If msg1.Length <= 70 Then
                                                            usedCredit = usedCredit + 1
                                                        ElseIf msg1.Length > 70 And msg1.Length <= 132 Then
                                                            usedCredit = usedCredit + 2
                                                        ElseIf msg1.Length > 132 And msg1.Length <= 198 Then
                                                            usedCredit = usedCredit + 3
                                                        ElseIf msg1.Length > 198 And msg1.Length <= 264 Then
                                                            usedCredit = usedCredit + 4
                                                        ElseIf msg1.Length > 264 And msg1.Length <= 330 Then
                                                            usedCredit = usedCredit + 5
                                                        ElseIf msg1.Length > 330 And msg1.Length <= 396 Then
                                                            usedCredit = usedCredit + 6
                                                        ElseIf msg1.Length > 396 And msg1.Length <= 462 Then
                                                            usedCredit = usedCredit + 7
                                                        ElseIf msg1.Length > 462 And msg1.Length <= 528 Then
                                                            usedCredit = usedCredit + 8
                                                        ElseIf msg1.Length > 528 And msg1.Length <= 594 Then
                                                            usedCredit = usedCredit + 9
                                                        ElseIf msg1.Length > 594 And msg1.Length <= 660 Then
                                                            usedCredit = usedCredit + 10
                                                        ElseIf msg1.Length > 660 And msg1.Length <= 726 Then
                                                            usedCredit = usedCredit + 11
                                                        ElseIf msg1.Length > 726 And msg1.Length <= 792 Then
                                                            usedCredit = usedCredit + 12
                                                        ElseIf msg1.Length > 792 And msg1.Length <= 858 Then
                                                            usedCredit = usedCredit + 13
                                                        ElseIf msg1.Length > 858 And msg1.Length <= 924 Then
                                                            usedCredit = usedCredit + 14
                                                        ElseIf msg1.Length > 924 And msg1.Length <= 990 Then
                                                            usedCredit = usedCredit + 15
                                                        ElseIf msg1.Length > 990 And msg1.Length <= 1056 Then
                                                            usedCredit = usedCredit + 16
                                                        End If
                                                    End If
                                                Catch ex As Exception

                                                End Try
                                            End If


                                        Next
                                    Else
                                        ' Single-number path: mnum is the mobileno parameter as
                                        ' read, and exactly one recipient is charged.
                                        tel = 1
                                        If ThruInternet = True Then

                                            If MobileFormat = "International" Then
                                                ' On this route the International prefix is applied
                                                ' before the credit is counted.
                                                mnum = PrependCntryCode(mnum)
                                            End If
                                            If Scheme = 0 Then
                                                If msg1.Length <= 160 Then
                                                    usedCredit = usedCredit + 1
                                                ElseIf msg1.Length > 160 And msg1.Length <= 304 Then
                                                    usedCredit = usedCredit + 2
                                                ElseIf msg1.Length > 304 And msg1.Length <= 456 Then
                                                    usedCredit = usedCredit + 3
                                                ElseIf msg1.Length > 456 And msg1.Length <= 608 Then
                                                    usedCredit = usedCredit + 4
                                                ElseIf msg1.Length > 608 And msg1.Length <= 760 Then
                                                    usedCredit = usedCredit + 5
                                                ElseIf msg1.Length > 760 And msg1.Length <= 912 Then
                                                    usedCredit = usedCredit + 6
                                                ElseIf msg1.Length > 912 And msg1.Length <= 1064 Then
                                                    usedCredit = usedCredit + 7
                                                ElseIf msg1.Length > 1064 And msg1.Length <= 1216 Then
                                                    usedCredit = usedCredit + 8
                                                ElseIf msg1.Length > 1216 And msg1.Length <= 1368 Then
                                                    usedCredit = usedCredit + 9
                                                ElseIf msg1.Length > 1368 And msg1.Length <= 1520 Then
                                                    usedCredit = usedCredit + 10
                                                ElseIf msg1.Length > 1520 And msg1.Length <= 1672 Then
                                                    usedCredit = usedCredit + 11
                                                ElseIf msg1.Length > 1672 And msg1.Length <= 1824 Then
                                                    usedCredit = usedCredit + 12
                                                ElseIf msg1.Length > 1824 And msg1.Length <= 1976 Then
                                                    usedCredit = usedCredit + 13
                                                ElseIf msg1.Length > 1976 And msg1.Length <= 2128 Then
                                                    usedCredit = usedCredit + 14
                                                ElseIf msg1.Length > 2128 And msg1.Length <= 2280 Then
                                                    usedCredit = usedCredit + 15
                                                ElseIf msg1.Length > 2280 And msg1.Length <= 2432 Then
                                                    usedCredit = usedCredit + 16
                                                End If
                                            ElseIf Scheme = 8 Then
                                                If msg1.Length <= 70 Then
                                                    usedCredit = usedCredit + 1
                                                ElseIf msg1.Length > 70 And msg1.Length <= 132 Then
                                                    usedCredit = usedCredit + 2
                                                ElseIf msg1.Length > 132 And msg1.Length <= 198 Then
                                                    usedCredit = usedCredit + 3
                                                ElseIf msg1.Length > 198 And msg1.Length <= 264 Then
                                                    usedCredit = usedCredit + 4
                                                ElseIf msg1.Length > 264 And msg1.Length <= 330 Then
                                                    usedCredit = usedCredit + 5
                                                ElseIf msg1.Length > 330 And msg1.Length <= 396 Then
                                                    usedCredit = usedCredit + 6
                                                ElseIf msg1.Length > 396 And msg1.Length <= 462 Then
                                                    usedCredit = usedCredit + 7
                                                ElseIf msg1.Length > 462 And msg1.Length <= 528 Then
                                                    usedCredit = usedCredit + 8
                                                ElseIf msg1.Length > 528 And msg1.Length <= 594 Then
                                                    usedCredit = usedCredit + 9
                                                ElseIf msg1.Length > 594 And msg1.Length <= 660 Then
                                                    usedCredit = usedCredit + 10
                                                ElseIf msg1.Length > 660 And msg1.Length <= 726 Then
                                                    usedCredit = usedCredit + 11
                                                ElseIf msg1.Length > 726 And msg1.Length <= 792 Then
                                                    usedCredit = usedCredit + 12
                                                ElseIf msg1.Length > 792 And msg1.Length <= 858 Then
                                                    usedCredit = usedCredit + 13
                                                ElseIf msg1.Length > 858 And msg1.Length <= 924 Then
                                                    usedCredit = usedCredit + 14
                                                ElseIf msg1.Length > 924 And msg1.Length <= 990 Then
                                                    usedCredit = usedCredit + 15
                                                ElseIf msg1.Length > 990 And msg1.Length <= 1056 Then
                                                    usedCredit = usedCredit + 16
                                                End If
                                            End If

                                            ' This prefix comes after the International one above,
                                            ' so with both settings on the number passes through
                                            ' PrependCntryCode twice.
                                            If ChkPrependCode = True Then
                                                mnum = PrependCntryCode(mnum)
                                            End If

                                            ' The credit has already been counted at this point.
                                            ' If this call throws, the outer Catch empties the
                                            ' reply and the Credit update below never runs, so
                                            ' nothing is deducted.
                                            MakeWebRequest(mnum, msg1)
                                        Else
                                            Try

                                                ' Only ChkPrependCode applies on the Outbox route;
                                                ' MobileFormat is not consulted for single Outbox
                                                ' rows.
                                                If ChkPrependCode = True Then
                                                    mnum = PrependCntryCode(mnum)
                                                End If

                                                ANo = FindNextANo("outbox")
                                                insertcmd = New SqlClient.SqlCommand("INSERT INTO Outbox VALUES(" & ANo & ",@mobileno,@message,'" & DateTime.Now.ToString("MM/dd/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "',@channel,@priority,'pending'," & Scheme & ")", con)
                                                insertcmd.Parameters.AddWithValue("@mobileno", If(mnum, ""))
                                                insertcmd.Parameters.AddWithValue("@message", If(msg1, ""))
                                                insertcmd.Parameters.AddWithValue("@channel", If(Channel, ""))
                                                insertcmd.Parameters.AddWithValue("@priority", If(mobPriority, ""))
                                                insertcmd.ExecuteNonQuery()
                                                If Scheme = 0 Then
                                                    If msg1.Length <= 160 Then
                                                        usedCredit = usedCredit + 1
                                                    ElseIf msg1.Length > 160 And msg1.Length <= 304 Then
                                                        usedCredit = usedCredit + 2
                                                    ElseIf msg1.Length > 304 And msg1.Length <= 456 Then
                                                        usedCredit = usedCredit + 3
                                                    ElseIf msg1.Length > 456 And msg1.Length <= 608 Then
                                                        usedCredit = usedCredit + 4
                                                    ElseIf msg1.Length > 608 And msg1.Length <= 760 Then
                                                        usedCredit = usedCredit + 5
                                                    ElseIf msg1.Length > 760 And msg1.Length <= 912 Then
                                                        usedCredit = usedCredit + 6
                                                    ElseIf msg1.Length > 912 And msg1.Length <= 1064 Then
                                                        usedCredit = usedCredit + 7
                                                    ElseIf msg1.Length > 1064 And msg1.Length <= 1216 Then
                                                        usedCredit = usedCredit + 8
                                                    ElseIf msg1.Length > 1216 And msg1.Length <= 1368 Then
                                                        usedCredit = usedCredit + 9
                                                    ElseIf msg1.Length > 1368 And msg1.Length <= 1520 Then
                                                        usedCredit = usedCredit + 10
                                                    ElseIf msg1.Length > 1520 And msg1.Length <= 1672 Then
                                                        usedCredit = usedCredit + 11
                                                    ElseIf msg1.Length > 1672 And msg1.Length <= 1824 Then
                                                        usedCredit = usedCredit + 12
                                                    ElseIf msg1.Length > 1824 And msg1.Length <= 1976 Then
                                                        usedCredit = usedCredit + 13
                                                    ElseIf msg1.Length > 1976 And msg1.Length <= 2128 Then
                                                        usedCredit = usedCredit + 14
                                                    ElseIf msg1.Length > 2128 And msg1.Length <= 2280 Then
                                                        usedCredit = usedCredit + 15
                                                    ElseIf msg1.Length > 2280 And msg1.Length <= 2432 Then
                                                        usedCredit = usedCredit + 16
                                                    End If
                                                ElseIf Scheme = 8 Then
                                                    If msg1.Length <= 70 Then
                                                        usedCredit = usedCredit + 1
                                                    ElseIf msg1.Length > 70 And msg1.Length <= 132 Then
                                                        usedCredit = usedCredit + 2
                                                    ElseIf msg1.Length > 132 And msg1.Length <= 198 Then
                                                        usedCredit = usedCredit + 3
                                                    ElseIf msg1.Length > 198 And msg1.Length <= 264 Then
                                                        usedCredit = usedCredit + 4
                                                    ElseIf msg1.Length > 264 And msg1.Length <= 330 Then
                                                        usedCredit = usedCredit + 5
                                                    ElseIf msg1.Length > 330 And msg1.Length <= 396 Then
                                                        usedCredit = usedCredit + 6
                                                    ElseIf msg1.Length > 396 And msg1.Length <= 462 Then
                                                        usedCredit = usedCredit + 7
                                                    ElseIf msg1.Length > 462 And msg1.Length <= 528 Then
                                                        usedCredit = usedCredit + 8
                                                    ElseIf msg1.Length > 528 And msg1.Length <= 594 Then
                                                        usedCredit = usedCredit + 9
                                                    ElseIf msg1.Length > 594 And msg1.Length <= 660 Then
                                                        usedCredit = usedCredit + 10
                                                    ElseIf msg1.Length > 660 And msg1.Length <= 726 Then
                                                        usedCredit = usedCredit + 11
                                                    ElseIf msg1.Length > 726 And msg1.Length <= 792 Then
                                                        usedCredit = usedCredit + 12
                                                    ElseIf msg1.Length > 792 And msg1.Length <= 858 Then
                                                        usedCredit = usedCredit + 13
                                                    ElseIf msg1.Length > 858 And msg1.Length <= 924 Then
                                                        usedCredit = usedCredit + 14
                                                    ElseIf msg1.Length > 924 And msg1.Length <= 990 Then
                                                        usedCredit = usedCredit + 15
                                                    ElseIf msg1.Length > 990 And msg1.Length <= 1056 Then
                                                        usedCredit = usedCredit + 16
                                                    End If
                                                End If
                                            Catch ex As Exception
                                                ' Nothing was queued or charged: the error reply goes out instead of success.
                                                Throw
                                            End Try
                                        End If


                                    End If
                                    ' Column 3 is the balance as read at the start of this
                                    ' request. The new value is written as an absolute number
                                    ' rather than decremented in SQL. Example: balance 10 and
                                    ' three 200-character numbers under scheme 0 give usedCredit
                                    ' 6, so Credit becomes 4. Because d caps recipients rather
                                    ' than credits, the result can be negative: balance 2 with two
                                    ' 200-character messages writes -2.
                                    credit = Dr.GetValue(3)
                                    ' The computed balance is concatenated into the statement as a
                                    ' quoted literal; only the user name is bound as a parameter.
                                    sql = "UPDATE UserManagement SET Credit='" & (credit - usedCredit) & "' WHERE UserName=@uname"
                                    Cmd = New SqlClient.SqlCommand(sql, con)
                                    Cmd.Parameters.AddWithValue("@uname", If(uname, ""))
                                    Cmd.ExecuteNonQuery()
                                    ' Success is reported even when some multi-recipient Outbox
                                    ' inserts failed and were skipped.
                                    response.Content = "Submitted Successfully..."
                                End If
                            Else
                                ' Reached when column 4 is not True for a user who otherwise
                                ' passed the validity and credit filters.
                                response.Content = "InActive User"
                            End If
                            Dr.Close()
                        Else
                            ' Dr is closed before the next ExecuteReader because the same
                            ' connection is reused, and a SqlConnection without multiple active
                            ' result sets allows only one open reader at a time.
                            Dr.Close()
                            ' Without the validity and credit filters, this lookup tells wrong
                            ' credentials apart from an expired or empty account.
                            Cmd = New SqlClient.SqlCommand("select * from UserManagement where UserName=@uname and UPassword=@upass", con)
                            Cmd.Parameters.AddWithValue("@uname", If(uname, ""))
                            Cmd.Parameters.AddWithValue("@upass", If(upass, ""))
                            Dr = Cmd.ExecuteReader
                            If Dr.Read Then
                                ' Name and password are compared again in code; a reason is worked
                                ' out only when both match.
                                If Dr.GetValue(0) = uname And Dr.GetValue(1) = upass Then
                                    ' Column 2 is compared with today's short date text. When it
                                    ' is not later, the account is marked CheckActive='False',
                                    ' which makes later queue-mode requests from this user answer
                                    ' "User Deactivated".
                                    If Not Dr.GetValue(2) > Now.ToShortDateString Then
                                        reply = "Your Validity is Expired"

                                        chkreplycmd = New SqlClient.SqlCommand("Update UserManagement SET CheckActive='False' WHERE UserName=@uname", con)
                                        chkreplycmd.Parameters.AddWithValue("@uname", If(uname, ""))
                                        chkreplycmd.ExecuteNonQuery()
                                        chkreplycmd.Dispose()


                                    End If
                                    ' Both checks always run. If the validity has expired and the
                                    ' credit is zero, both updates execute and the credit message
                                    ' overwrites the expiry message.
                                    If Not Dr.GetValue(3) > 0 Then
                                        reply = "Your SMS Credit Is 0"

                                        chkreplycmd = New SqlClient.SqlCommand("Update UserManagement SET CheckActive='False' WHERE UserName=@uname", con)
                                        chkreplycmd.Parameters.AddWithValue("@uname", If(uname, ""))
                                        chkreplycmd.ExecuteNonQuery()
                                        chkreplycmd.Dispose()

                                    End If
                                    ' If neither condition fires, reply keeps its initial empty
                                    ' value and that is what is sent back.
                                    response.Content = reply
                                End If
                            Else
                                ' No row for this name and password pair means the credentials
                                ' themselves do not match.
                                response.Content = "Username and Password not Valid"
                            End If
                            Dr.Close()

                        End If

                    End If
                End If
            End If


            ' Reached after any branch completes without an exception.
            Return True
        Catch ex As Exception
            ' An exception anywhere, whether from a failed SQL command, CInt or an inner rethrow,
            ' replaces any text already set with an empty reply. Work already done, such as stored
            ' requests or inserted Outbox rows, is not undone.
            response.Content = ""
            Return True
        End Try

    End Function


End Class
