' Holds the application's shared state and start-up path: Main opens the database connections and
' loads settings through Connect, starts the HTTP API and the optional queue thread, then runs the
' MDI parent form. The module-level connections, commands and readers are reused by every routine
' here, so work on one connection must not overlap with an open reader on it. Outgoing messages
' either go straight to a web gateway through MakeWebRequest, which logs each number to sent or
' notsend, or are inserted into the outbox table by GenerateSimple. FindNextANo hands out row keys
' from an in-memory counter that is seeded once per table from the database. GenerateSMS and
' Generate write message text to files, splitting long text and picking a file name that is not
' yet taken.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Threading
Imports System.IO

Module MainModule

    ''' <summary>
    ''' con carries the settings read, the caption counts, the sent and notsend inserts and
    ''' FindNextANo's key lookup; con1 carries the outbox transaction in GenerateSimple; con2 is
    ''' opened with the same connection string.
    ''' </summary>
    Public con As New SqlConnection
    Public con1 As New SqlConnection
    Public con2 As New SqlConnection
    ''' <summary>
    ''' GenerateSimple assigns trans for each outbox insert and commits or rolls it back before it
    ''' leaves the SyncLock.
    ''' </summary>
    Public trans As SqlTransaction
    Public trans1 As SqlTransaction
    ''' <summary>
    ''' FindNextANo uses com5 and dr5, so those two are only touched inside its lock; com and com1
    ''' are replaced with a new command at each use.
    ''' </summary>
    Public com, com1, com2, com5 As SqlCommand
    Public dr, dr1, dr2, dr5 As SqlDataReader
    Public da As SqlDataAdapter

    Public Dia As Dialog
    Public Dia1 As Dialog1
    Public Dia2 As Dialog2
    Public isRegisteredUser As Boolean

    'SMS Express Edition
    Public ObjStartSMS As frmStartSMS
    Public ObjDetectDevice As frmDetectDevices
    Public ObjContact As frmContact
    Public ObjGroup As frmGroup
    Public ObjCompose As frmCompose
    Public ObjFormat As frmFormats
    Public ObjFileFormat As frmFileFormats
    Public ObjInbox As frmInbox
    Public ObjOutbox As frmOutbox
    Public ObjSent As frmSent
    Public ObjFailure As frmFailure
    Public ObjSchedule As frmSchedule
    Public ObjWebInbox As frmReadFromWeb
    Public ObjInboxTodir As frmInboxToDirectory
    'Filtering
    Public ObjAllow As frmAllowed
    Public ObjAllowSetting As frmAllowedSetting
    Public ObjNotAllow As frmNotAllowed
    'KEYWORD AND AUTOREPLY
    Public ObjTemplate As frmTemplate
    Public ObjKeyword As frmKeyword
    Public ObjStudKeyword As frmStudentKeyword
    Public ObjReplyDetails As frmAutoreply
    Public ObjReplySetting As frmAutoReplySettings
    Public ObjCheckBalance As frmCheckBalance
    'KEYWORD FORWARD
    Public ObjForward As frmForward
    Public ObjKeyForward As frmKeywordForwarder
    Public ObjForwardAllowSetting As frmForwardAllowedSetting
    Public ObjForwardAllowed As frmForwardAllowed
    Public ObjForwardNotAllowed As frmForwardNotAllowed
    'SUBSCRIBE
    Public ObjSubSetting As frmSubScribeSettings
    Public ObjCategory As frmSubCategory
    Public ObjSubCatInfo As frmSubCategoryInfo
    Public ObjSubCompose As frmSubCompose
    'Tools [SETTINGS]
    Public ObjGateway As frmSettings
    Public ObjSetting As frmSettings1
    Public ObjDirOutbox As frmOutboxDirectory
    Public ObjPortSetting As frmPortSetting
    Public ObjDeleteFromSIm As frmDeleteFromSIM
    Public ObjIMEICount As frmIMEIDetail
    Public ObjInitialize As frmInitModem
    Public ObjHttpSettings As frmHttpSettings
    Public ObjUserMgt As frmUserManagement
    Public ObjNotAllowMessage As frmNotAllowedMessage
    Public ObjCon As frmSqlConnection
    'Tools [SIM CARD MAP]
    Public ObjSimMap As frmSimCardMap
    'ABOUT US
    Public ObjAboutUs As frmAboutUs1
    Public ObjMDI As MDIParent

    ''' <summary>
    ''' Arrays declared with an upper bound of 10 have 11 slots, indexes 0 through 10; the same
    ''' holds for every (10) array in this module.
    ''' </summary>
    Public ObjPBSignal(10) As String
    Public ObjMobNo(10) As String
    Public http_flag As Boolean = False

    Public StartInboxDir As Boolean
    Public StartOutboxDir As Boolean
    Public StartReadWeb As Boolean
    Public Mode As String

    'Lib Function For INI FILE
    Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" _
        (ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, _
        ByVal lpDefault As String, _
        ByVal lpReturnedString As String, _
        ByVal nSize As Integer, _
        ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' The ANSI Win32 call fills a caller-allocated unmanaged buffer with null-separated section
    ''' names and returns the number of characters it copied.
    ''' </summary>
    Declare Ansi Function GetPrivateProfileSectionNames Lib "kernel32.dll" Alias "GetPrivateProfileSectionNamesA" _
        (ByVal lpReturnedString As IntPtr, _
         ByVal nSize As Integer, _
         ByVal lpFileName As String) As Integer
    Public FormatIndex As Integer
    Public DailyCount As Integer

    Public MainMobile As String
    Public MainMessage As String
    '------------------------------------------------------------------------------
    'UPDATE ON 22.10.07

    Public scheduleflag, autoreplyflag, incomingflag As Boolean
    ''' <summary>
    ''' Each thread slot runs the worker object in the same slot of the array that follows it.
    ''' </summary>
    Public thrAutoreply(10) As Thread
    Public objAutoreply(10) As AutoReply

    Public thrWebRead(10) As Thread
    Public objWebRead(10) As WebRead

    'UPDATE ON 22.10.07
    '-------------------------------------------------------------------------------
    'Keyword Forward
    Public dOutFlag As Boolean

    'WEBREAD Thread
    Public WebReadFlag As Boolean
    'Inbox Thread
    Public InboxDirFlag As Boolean

    'Global variable
    Public ConStr, AppPath As String

    ''' <summary>
    ''' Connect gives each of these a new string instance. GenerateSimple locks on GNo, so assigning
    ''' a new value to GNo changes the object that later callers synchronize on.
    ''' </summary>
    Public GNo, SNo, FNo, AAno As String

    'HTTP SMS VARIABLES
    Public WebReq As WebRequest
    Public Response As HttpWebResponse
    Public st As Stream
    Public sr As StreamReader
    Public URL, InURL, ResponseAnswer As String
    Public MobileFormat, CountryCodes, PhoneLen As String
    Public ThruInternet, InThruInternet, AutoReplyOn As Boolean
    Public MobileRequest, ThreadCount As Integer
    Public InLastCount, InDelay As Integer
    Public UName, PWord As String
    Public InUName, InPWord As String
    Public WRUName, WRPWord, WRGlobalText As String
    Public WRFSize, WRQSize, WRQDelay, WRWDelay As Integer
    Public GForward, GAutoReply, Search As Boolean
    Public SaveSent As Boolean
    Public MaintainIMEI As Boolean
    Public ChkPostPaid As Boolean
    Public ChkPrependCode As Boolean
    Public ProcessLog As String
    Public ChannelStr, ReadChannelStr As String
    Public gflag As Boolean
    Public QueueFlag As Boolean

    Public QueueHttpMessage As Boolean
    Public HttpPort As Integer
    Public thr_process As Thread

    Public thrSchedule As Thread
    Public objSchThr As ScheduleThread
    Public thrRead As Thread
    Public objRead As ReadInbox

    Public thrDOutbox As Thread
    Public objDOutbox As DirOutboxClass

    Public thrInboxDir As Thread
    Public objInboxDir As InboxToDirectory

    Public ObjPduDec As PDUdecoder

    '12.03.13 Auto Start
    Public AutoStart As Boolean

    '29.07.14 BULK MSG COMPOSE
    Public SMSflag(10) As Boolean
    Public MobNo(10), InOut(10), Stype(10), Status(10) As String
    ''' <summary>
    ''' SCount through SendSpeed are 11-slot arrays, while FAuto, SAuto, IAuto and OAuto are plain
    ''' integers on the same line.
    ''' </summary>
    Public SCount(10), FCount(10), RCount(10), SendSpeed(10) As Integer, FAuto, SAuto As Integer, IAuto As Integer, OAuto As Integer
    Public mno As Integer
    Public sw As StreamWriter
    Public InCount As Integer, OutCount As Integer, SentCount As Integer, FailCount As Integer, AutoReplyCount As Integer
    Public atimeout As Integer
    Public webTimeout As Integer

    Public objSMSCallClass(10) As SMSClass
    Public thrSMSCall(10) As Thread
    Public SMSLog(10) As String

    ''' <summary>
    ''' Maps a table name to the last key FindNextANo issued for it; reads and writes happen only
    ''' under AutoNolocker.
    ''' </summary>
    Public AutoNoDictionary As New Dictionary(Of String, Integer)
    Public AutoNolocker As New Object()

    Public thrProcessQ As Thread

    ''' <summary>
    ''' GenerateSimple sets this module-wide field before each web send and clears it afterwards.
    ''' </summary>
    Private mobstr As String

    Private count As Integer = 1
    ''' <summary>
    ''' Works as a first-in, first-out queue: ProcessQueue always takes and removes the item at
    ''' index 0.
    ''' </summary>
    Public ArrayListRequestQueue As New ArrayList

    ''' <summary>
    ''' Connect must run first, because StartHttpApi reads HttpPort and QueueHttpMessage, which only
    ''' Connect loads from settings1.
    ''' </summary>
    Sub Main()
        Connect()
        StartHttpApi()
        ObjMDI = New MDIParent
        Application.Run(ObjMDI)
    End Sub

    ' Serves the HTTP API on HttpPort and, in queue mode, starts the thread that submits the queued requests.
    Sub StartHttpApi()
        ' HttpPort keeps its Integer default of 0 when Connect read no settings row.
        Dim server As New RedCorona.Net.HttpServer(HttpPort, New MyHandler)
        If QueueHttpMessage Then
            ' The flag is set before the thread starts so the loop in ProcessQueue is entered;
            ' setting it False later ends that loop.
            QueueFlag = True
            thrProcessQ = New Thread(AddressOf ProcessQueue)
            ' As a background thread it does not keep the process alive once the MDI form has
            ' closed.
            thrProcessQ.IsBackground = True
            thrProcessQ.Start()
        End If
    End Sub

    ' Takes the requests of ArrayListRequestQueue in turn while QueueFlag is set, and submits each through
    ' MyHandler's direct mode.
    Sub ProcessQueue()
        Dim handler As New MyHandler
        While QueueFlag
            If ArrayListRequestQueue.Count > 0 Then
                ' Each queued item must be an HttpRequest, since the ArrayList element is
                ' converted implicitly here.
                Dim request As RedCorona.Net.HttpRequest = ArrayListRequestQueue(0)
                ArrayListRequestQueue.RemoveAt(0)
                ' Nothing is passed in place of a server and a throw-away response is supplied, so
                ' any reply the handler writes is discarded.
                handler.Process(Nothing, request, New RedCorona.Net.HttpResponse)
            Else
                ' With an empty queue the thread polls every 100 ms instead of spinning.
                Thread.Sleep(100)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Closing any open connection first lets Connect be called again after the connection string
    ''' changes.
    ''' </summary>
    Sub Connect()
        If con.State = ConnectionState.Open Then
            con.Close()
        End If
        If con1.State = ConnectionState.Open Then
            con1.Close()
        End If
        If con2.State = ConnectionState.Open Then
            con2.Close()
        End If

        ' Removes "\bin\debug" in any letter case, so a run from "C:\App\bin\Debug" reads its
        ' settings file from "C:\App".
        AppPath = Replace(Application.StartupPath, "\bin\debug", "", 1, -1, CompareMethod.Text)
        ' Only the first line of ConSettings.txt is read, and it is taken as the whole connection
        ' string.
        Dim info As New FileInfo(AppPath & "\ConSettings.txt")

        If info.Exists = True Then
            Dim sr As New StreamReader(AppPath & "\ConSettings.txt")
            ConStr = sr.ReadLine()
            sr.Close()
        End If

        ' In VB, comparing a String with Nothing or with "" is true for either value, so the
        ' connections are opened only when a non-empty connection string was loaded.
        If Not (ConStr = Nothing And ConStr = "") Then
            con.ConnectionString = ConStr
            con.Open()

            con1.ConnectionString = ConStr
            con1.Open()
            con2.ConnectionString = ConStr
            con2.Open()

            ' Only the first row of settings1 is used.
            com1 = New SqlCommand("select * from settings1", con)
            dr1 = com1.ExecuteReader
            If dr1.Read Then
                ' A null chkauto gives an empty string from ToString, which equals Nothing in VB,
                ' so AutoStart then keeps its current value.
                If dr1("chkauto").ToString <> Nothing Then
                    AutoStart = dr1("chkauto")
                End If
                ' The remaining columns are converted without a null check, so each of them must
                ' hold a value.
                QueueHttpMessage = dr1("QueueHttpMessage")
                ThruInternet = dr1("ThruInternet")
                URL = dr1("URL").ToString
                UName = dr1("UName").ToString
                PWord = dr1("PWord").ToString
                ResponseAnswer = dr1("ResponseAnswer").ToString
                webTimeout = dr1("webTimeout")
                MobileRequest = dr1("MobileRequest")
                MobileFormat = dr1("MobileFormat").ToString
                CountryCodes = dr1("CountryCodes").ToString
                PhoneLen = dr1("PhoneLen").ToString
                ChkPrependCode = dr1("ChkPrependCode")
                HttpPort = dr1("HttpPort")
            End If
            ' The reader is closed so that later commands on con can run.
            dr1.Close()
        End If

        ' These four are assigned whether or not the database part above ran.
        GNo = New String("2")
        SNo = New String("2")
        FNo = New String("2")
        AAno = New String("2")
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the text can sit inside a SQL string literal; for example
    ''' O'Neil becomes O''Neil.
    ''' </summary>
    Function Rep(ByVal s As String) As String
        Return s.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Each button caption shows a count only when it is non-zero, for example "Sent (5)" or plain
    ''' "Sent". The Catch discards every error, so a failed query leaves that caption and all later
    ''' ones unchanged.
    ''' </summary>
    Sub RefreshCaption()
        Try
            Dim totfail, totsent, totinbox, totschedule, totoutbox, totautoreply As Integer
            com = New SqlCommand("select count(*) from notsend", con)
            totfail = com.ExecuteScalar
            If totfail <> 0 Then
                ObjMDI.cmdfailure.Text = "Failure (" & totfail & ")"
            Else
                ObjMDI.cmdfailure.Text = "Failure"
            End If

            com = New SqlCommand("select count(*) from sent", con)
            totsent = com.ExecuteScalar
            If totsent <> 0 Then
                ObjMDI.cmdsent.Text = "Sent (" & totsent & ")"
            Else
                ObjMDI.cmdsent.Text = "Sent"
            End If

            com = New SqlCommand("select count(*) from Received", con)
            totinbox = com.ExecuteScalar
            If totinbox <> 0 Then
                ObjMDI.cmdinbox.Text = "Inbox (" & totinbox & ")"
            Else
                ObjMDI.cmdinbox.Text = "Inbox"
            End If

            com = New SqlCommand("select count(*) from schedulesms", con)
            totschedule = com.ExecuteScalar
            If totschedule <> 0 Then
                ObjMDI.cmdschedule.Text = "Schedule (" & totschedule & ")"
            Else
                ObjMDI.cmdschedule.Text = "Schedule"
            End If

            com = New SqlCommand("select count(*) from outbox", con)
            totoutbox = com.ExecuteScalar
            If totoutbox <> 0 Then
                ObjMDI.cmdoutbox.Text = "Outbox (" & totoutbox & ")"
            Else
                ObjMDI.cmdoutbox.Text = "Outbox"
            End If

            com = New SqlCommand("select count(*) from AutoreplyDetails", con)
            totautoreply = com.ExecuteScalar
            If totautoreply <> 0 Then
                ObjMDI.cmdAutoReplyEntry.Text = "A.Reply(" & totautoreply & ")"
            Else
                ObjMDI.cmdAutoReplyEntry.Text = "Auto Reply"
            End If

            '------------------------------- REFRESH CAPTION IN STATUSPANEL ---------------------------

            Dim todayout, todayin, todayfail, todaysent, todayautoreply As Integer
            '--------------------------------OUT-----------------------------------
            com = New SqlCommand("select count(*) from outbox where Convert (varchar(10), CreatedDtTime, 101) ='" & Date.Now.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'", con)
            ' SQL Server style 101 renders the date as mm/dd/yyyy, which matches the invariant
            ' MM/dd/yyyy string built here, so only rows created today are counted.
            todayout = com.ExecuteScalar
            If todayout <> 0 Then
                ObjMDI.lblout.Text = "Today (" & todayout & ")"
            Else
                ObjMDI.lblout.Text = "Today"
            End If

            '----------------------------------------------------------------------


            '----------------------------- IN--------------------------------------
            com = New SqlCommand("select count(*) from Received where Convert (varchar(10), CreatedDtTime, 101) ='" & Date.Now.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'", con)
            todayin = com.ExecuteScalar
            If todayin <> 0 Then
                ObjMDI.lblin.Text = "Today (" & todayin & ")"
            Else
                ObjMDI.lblin.Text = "Today"
            End If
            '--------------------------------------------------------------------------


            '-------------------------------FAIL--------------------------------------
            com = New SqlCommand("select count(*) from NotSend where Convert (varchar(10), CreatedDtTime, 101) ='" & Date.Now.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'", con)
            todayfail = com.ExecuteScalar
            If todayfail <> 0 Then
                ObjMDI.lblfail.Text = "Today (" & todayfail & ")"
            Else
                ObjMDI.lblfail.Text = "Today"
            End If
            '-------------------------------------------------------------------------


            '------------------------------SUCCESS------------------------------------
            com = New SqlCommand("select count(*) from Sent where Convert (varchar(10), CreatedDtTime, 101) ='" & Date.Now.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'", con)
            todaysent = com.ExecuteScalar
            If todaysent <> 0 Then
                ObjMDI.lblsuc.Text = "Today (" & todaysent & ")"
            Else
                ObjMDI.lblsuc.Text = "Today"
            End If
            '---------------------------------------------------------------------------

            'AUTOREPLY
            com = New SqlCommand("select count(*) from AutoreplyDetails where Convert (varchar(10), MessageDateTime, 101) ='" & Date.Now.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'", con)
            todayautoreply = com.ExecuteScalar
            If todayautoreply <> 0 Then
                ObjMDI.lblAutoReply.Text = "Today (" & todayautoreply & ")"
            Else
                ObjMDI.lblAutoReply.Text = "Today"
            End If
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Keeps the last 10 characters and puts "91" in front; "09876543210" becomes "919876543210",
    ''' while a short number such as "12345" is kept whole and becomes "9112345".
    ''' </summary>
    Function Add91(ByVal mobno As String) As String
        Dim mn As String
        mn = mobno
        If mn.Length > 10 Then
            mn = mn.Substring(mn.Length - 10)
        End If
        mn = "91" & mn
        Return mn
    End Function

    ''' <summary>
    ''' PhoneLen is a String that VB converts to a number for the comparison and Substring, so it
    ''' must hold digits. With PhoneLen "8", "0012345678" is cut to "12345678" and then prefixed
    ''' with CountryCodes.
    ''' </summary>
    Function PrependCntryCode(ByVal mobno As String) As String
        Dim mn As String
        mn = mobno
        If mn.Length > PhoneLen Then
            mn = mn.Substring(mn.Length - PhoneLen)
        End If
        mn = CountryCodes & mn
        Return mn
    End Function

    Sub MakeWebRequest(ByVal mobstr As String, ByVal message As String)
        Dim ResLine, strarr(200) As String
        Dim i, autono As Integer
        Dim newURL As String
        ' -1 remains only when no row is written.
        autono = -1

        ' An empty recipient string sends nothing and logs nothing.
        If Not mobstr = "" Then
            message = Trim(message)
            ' Line breaks are normalised to a bare LF: CRLF becomes LF first, and any CR left over
            ' is then removed.
            message = message.Replace(vbCrLf, vbLf)
            message = message.Replace(vbCr, "")
            ' Unregistered installs get a fixed trailer appended, and that longer text is both
            ' sent and logged.
            If isRegisteredUser = False Then
                message = message & Chr(32) & "Powered by www.smsvendor.example"
            End If
            newURL = URL
            newURL = newURL.Replace("<username>", UrlEncode(UName))
            newURL = newURL.Replace("<password>", UrlEncode(PWord))
            ' The mobile number is inserted without URL encoding, so a comma-separated list
            ' reaches the gateway as it stands; the user name, password and message are encoded.
            newURL = newURL.Replace("<mobileno>", mobstr)
            newURL = newURL.Replace("<message>", UrlEncode(message))
            Try

                Dim req As HttpWebRequest = DirectCast(WebRequest.Create(newURL), HttpWebRequest)

                req.Method = "GET"

                req.AllowAutoRedirect = True

                ' HttpWebRequest.Timeout is in milliseconds.
                req.Timeout = webTimeout


                req.PreAuthenticate = True

                req.KeepAlive = True

                req.ContentType = "application/x-www-form-urlencoded"

                req.Credentials = CredentialCache.DefaultCredentials

                req.UserAgent = "Mozilla/5.0 (Windows NT 6.1; WOW64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/57.0.2987.133 Safari/537.36"

                Dim resp As HttpWebResponse = DirectCast(req.GetResponse(), HttpWebResponse)

                st = resp.GetResponseStream()
                sr = New StreamReader(st)
                ResLine = sr.ReadToEnd
                sr.Close()

                ResLine = Trim(ResLine)

                ' Success is judged only by whether the trimmed response body contains
                ' ResponseAnswer; the HTTP status is not checked.
                If ResLine.Contains(ResponseAnswer) = False Then
                    If mobstr.Contains(",") Then
                        ' A comma-separated list gets one row and one new key per number, all
                        ' carrying the same message and timestamp.
                        strarr = mobstr.Split(",")
                        For i = 0 To UBound(strarr)
                            autono = FindNextANo("notsend")
                            com = New SqlCommand("insert into notsend values (" & autono & ",@mobile,@message,'" & Date.Now.ToString("MM/dd/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','Web','Web') ", con)
                            com.Parameters.AddWithValue("@mobile", strarr(i))
                            com.Parameters.AddWithValue("@message", message)
                            com.ExecuteNonQuery()
                        Next
                    Else
                        autono = FindNextANo("notsend")
                        com = New SqlCommand("insert into notsend values (" & autono & ",@mobile,@message,'" & Date.Now.ToString("MM/dd/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','Web','Web') ", con)
                        com.Parameters.AddWithValue("@mobile", mobstr)
                        com.Parameters.AddWithValue("@message", message)
                        com.ExecuteNonQuery()
                    End If
                Else
                    If mobstr.Contains(",") Then
                        strarr = mobstr.Split(",")
                        For i = 0 To UBound(strarr)
                            autono = FindNextANo("sent")
                            com = New SqlCommand("insert into sent values (" & autono & ",@mobile,@message,'" & Date.Now.ToString("MM/dd/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','Web','Web') ", con)
                            com.Parameters.AddWithValue("@mobile", strarr(i))
                            com.Parameters.AddWithValue("@message", message)
                            com.ExecuteNonQuery()
                        Next
                    Else
                        autono = FindNextANo("sent")
                        com = New SqlCommand("insert into sent values (" & autono & ",@mobile,@message,'" & Date.Now.ToString("MM/dd/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','Web','Web') ", con)
                        com.Parameters.AddWithValue("@mobile", mobstr)
                        com.Parameters.AddWithValue("@message", message)
                        com.ExecuteNonQuery()
                    End If
                End If
            Catch ex As Exception
                If mobstr.Contains(",") Then
                    strarr = mobstr.Split(",")
                    For i = 0 To UBound(strarr)
                        autono = FindNextANo("notsend")
                        com = New SqlCommand("insert into notsend values (" & autono & ",@mobile,@message,'" & Date.Now.ToString("MM/dd/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','Web','Web') ", con)
                        com.Parameters.AddWithValue("@mobile", strarr(i))
                        com.Parameters.AddWithValue("@message", message)
                        com.ExecuteNonQuery()
                    Next
                Else
                    autono = FindNextANo("notsend")
                    com = New SqlCommand("insert into notsend values (" & autono & ",@mobile,@message,'" & Date.Now.ToString("MM/dd/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','Web','Web') ", con)
                    com.Parameters.AddWithValue("@mobile", mobstr)
                    com.Parameters.AddWithValue("@message", message)
                    com.ExecuteNonQuery()
                End If
            End Try
        End If
    End Sub

    Sub GenerateSMS(ByVal path As String, ByVal filename As String, ByVal message As String)
        Try
            ' Longer text is cut to 130 characters so that there is room for the trailer; shorter
            ' text just has the trailer appended.
            If isRegisteredUser = False Then
                If message.Length > 130 Then
                    message = message.Remove(130)
                    message = message.Insert(130, Chr(32) & "Powered by www.smsvendor.example")
                Else
                    message = message & Chr(32) & "Powered by www.smsvendor.example"
                End If
            End If

            ' Text longer than 160 characters is written as several files. Each piece is taken
            ' from the first 159 characters and cut at the last space in them; if there is none,
            ' all 159 are used. For a 300-character text with its last early space at 150, the
            ' first piece is 150 characters and the other 150, which begin with that space, form
            ' the second.
            If message.Length > 160 Then
                Dim mstr, tstr As String
                Dim k As Integer
                mstr = message
                While mstr.Length > 0
                    'taking 0 to 160 message
                    If mstr.Length > 160 Then
                        tstr = mstr.Substring(0, 159)
                        'trying to cut the message at the complete word
                        k = tstr.LastIndexOf(" ")
                        If k <= 0 Then k = tstr.Length
                        'taking the message from start to last complete word
                        tstr = mstr.Substring(0, k)
                        'taking the remaning text to send
                        mstr = mstr.Substring(k)
                    Else
                        'if mstr is less than 160 digits
                        tstr = mstr
                        mstr = ""
                    End If
                    'sending it the generate file
                    Generate(path, filename, tstr)
                End While
            Else
                Generate(path, filename, message)
            End If
        Catch ex As Exception
            ' Errors are shown to the user in a message box and are not passed to the caller.
            MsgBox(ex.Message & ex.StackTrace, , "Error")
        End Try
    End Sub

    Sub Generate(ByVal path As String, ByVal fname As String, ByVal message As String)
        Dim ctr As Integer
        ctr = 0
        ' Each piece passed in gets the same 130-character trailer rule that GenerateSMS applies.
        If isRegisteredUser = False Then
            If message.Length > 130 Then
                message = message.Remove(130)
                message = message.Insert(130, Chr(32) & "Powered by www.smsvendor.example")
            Else
                message = message & Chr(32) & "Powered by www.smsvendor.example"
            End If
        End If

        ' path is joined directly to the file name, so it must end with a separator. If
        ' "C:\out\sms.txt" and "sms_1.txt" both exist, the text goes to "sms_2.txt".
        If fileexist(path & fname & ".txt") Then
            ctr = ctr + 1
            Dim flag As Boolean
            flag = False
            'WHILE LOOP WILL CONTINUOUSLY CREATE FILE
            'UNTIL CREATES A SMS.TXT FILE
            'INCREMENT CTR IS INCREAMENT VALUE FOR FILENAME
            'FIRST SMS_1.TXT , IF(fileexist(path & fname & "_" & ctr & ".txt") THEN IT WILL BE SMS_2.TXT AND SO ON
            While flag = False
                If fileexist(path & fname & "_" & ctr & ".txt") = False Then
                    Dim x1 As New StreamWriter(path & fname & "_" & ctr & ".txt")
                    x1.Write(message)
                    flag = True

                    x1.Close()
                Else
                    ctr = ctr + 1
                End If
            End While
        Else
            Dim x1 As New StreamWriter(path & fname & ".txt")
            x1.Write(message)
            x1.Close()
        End If
    End Sub

    ''' <summary>
    ''' prior is written into the outbox row as a number.
    ''' </summary>
    Sub GenerateSimple(ByVal mobile As String, ByVal message As String, ByVal prior As Integer)
        Dim sql As String
        If ThruInternet Then
            'Reformating mobile no to assign only one format
            If MobileFormat = "International" Then
                mobstr = Add91(mobile)
            Else
                mobstr = mobile
            End If

            MakeWebRequest(mobstr, message)
            mobstr = ""
        Else
            ' Serializes outbox inserts across threads that lock on the same GNo instance.
            SyncLock GNo
                Try
                    trans = con1.BeginTransaction(IsolationLevel.ReadCommitted)

                    ' The key comes from FindNextANo on con, outside this transaction, so a
                    ' rolled-back insert still uses up its key.
                    mno = FindNextANo("outbox")

                    ' Values are concatenated into the SQL, so mobile and message go through Rep.
                    ' The row stores the key, mobile, message, creation time, 'Any', priority,
                    ' 'Pending' and 0.
                    sql = "insert into outbox values(" & mno & ",'" & Rep(mobile) & "','" & Rep(message) & "','" & Date.Now.ToString("MM/dd/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','Any'," & prior & ",'Pending',0) "
                    com1 = New SqlCommand(sql, con1, trans)
                    com1.ExecuteNonQuery()
                    trans.Commit()
                Catch ex As Exception
                    ' The insert is rolled back and the error goes on to the caller. A transaction
                    ' that never began, or has already ended, has nothing to roll back.
                    If trans IsNot Nothing AndAlso trans.Connection IsNot Nothing Then trans.Rollback()
                    Throw
                End Try
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' FileInfo.Exists returns False for a directory and for a path that cannot be checked.
    ''' </summary>
    Function fileexist(ByVal f As String) As Boolean
        'function used to check for file exists
        Dim fileinf As New FileInfo(f)
        If fileinf.Exists Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Removes every CR and LF, joining the lines with nothing between them.
    ''' </summary>
    Function RepSplChar(ByVal s As String) As String
        'function used to replace the enter key and next line from string s
        s = s.Replace(vbCr, "")
        s = s.Replace(vbLf, "")
        s = s.Replace(vbCrLf, "")
        Return s
    End Function

    ''' <summary>
    ''' The first call for a table reads its highest autono and returns one more, or 1 when the
    ''' table is empty. Later calls only add one to the cached value, so a table whose top key is 41
    ''' yields 42, then 43, and rows written elsewhere afterwards are not noticed.
    ''' </summary>
    Function FindNextANo(ByVal tblname As String) As Integer
        Dim anoNext As Integer
        SyncLock AutoNolocker
            If Not AutoNoDictionary.ContainsKey(tblname) Then
                ' The table name is concatenated into the SQL.
                com5 = New SqlCommand("select top 1 autono from " & tblname & " order by autono desc", con)
                dr5 = com5.ExecuteReader
                If dr5.Read = False Then
                    anoNext = 0
                Else
                    anoNext = dr5("autono")
                End If
                dr5.Close()

                anoNext = anoNext + 1
                AutoNoDictionary.Add(tblname, anoNext)
            Else
                anoNext = AutoNoDictionary(tblname) + 1
                ' Removing and adding the key again stores the new value.
                AutoNoDictionary.Remove(tblname)
                AutoNoDictionary.Add(tblname, anoNext)
            End If
            Return anoNext
        End SyncLock
    End Function

    ''' <summary>
    ''' Called as the user types: the first item whose leading characters match the text up to the
    ''' caret, ignoring case, replaces the text, and the caret stays where it was. A caret at
    ''' position 0 does nothing.
    ''' </summary>
    Public Sub AutoCompleteCombo(ByVal sender As Object)
        Dim _combo As ComboBox = DirectCast(sender, ComboBox)
        Dim i As Integer
        Dim matched As Boolean
        Dim s As String = _combo.Text
        Dim pos As Integer = _combo.SelectionStart
        If pos = 0 Then Return
        matched = False
        For i = 0 To _combo.Items.Count - 1
            If UCase(Mid$(CType(_combo.Items(i), String), 1, pos)) _
                    = UCase(Mid$(s, 1, pos)) Then
                _combo.Text = CType(_combo.Items(i), String)
                _combo.SelectionStart = pos
                matched = True
                Exit For
            End If
        Next i
        ' With no match, the character just before the caret is dropped; with items "Alpha" and
        ' "Beta", text "Bx" and the caret at 2 become "B" with the caret at 1.
        If Not matched Then
            _combo.Text = Mid$(s, 1, pos - 1) & Mid$(s, pos + 1)
            _combo.SelectionStart = pos - 1
        End If
    End Sub

End Module
