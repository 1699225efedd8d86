' Stand-in for the hosted payment-session server, so that the program and its tests run on this
' machine. It answers the five endpoints that SecureSession.SessionInitialize builds, keeps its
' sessions in memory while it runs and takes card details on its payment page without charging
' anything. It cannot deliver mail or SMS: it writes each message it would send to its console.
Imports System.Collections.Specialized
Imports System.Net
Imports System.Threading

Public Class SessionServer
    ' What the reply for a completed session carries, as SecureSession.CheckSession reads it.
    Private Const ResultFields As String = "gateid completed approved authcode declinestr avsreply cvv2reply corporatecardindicator invoiceno approvedamt bal transtype cardtype cardname last4 tip keyed expmonth expyear MyCustomField"
    Private ReadOnly Listener As New HttpListener
    Private ReadOnly ClientId, Password As String
    ' Each session holds the fields it was created with and, once paid, the payment's results.
    ' Every request is answered under this lock.
    Private ReadOnly Sessions As New Dictionary(Of String, NameValueCollection)
    Private ReadOnly AuthCodes As New Random
    Private Payments As Integer

    ''' <summary>Arguments: PORT CLIENTID PASSWORD.</summary>
    Public Shared Sub Main(ByVal args() As String)
        Dim server As New SessionServer(CInt(args(0)), args(1), args(2))
        Console.WriteLine("Session server stand-in listening on http://127.0.0.1:" & args(0) & "/")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub New(ByVal port As Integer, ByVal clientid As String, ByVal password As String)
        Me.ClientId = clientid
        Me.Password = password
        Listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        Listener.Start()
        Listener.BeginGetContext(AddressOf Accept, Nothing)
    End Sub

    Private Sub Accept(ByVal result As IAsyncResult)
        Listener.BeginGetContext(AddressOf Accept, Nothing)
        Dim context As HttpListenerContext = Listener.EndGetContext(result)
        Dim fields As NameValueCollection
        Using reader As New IO.StreamReader(context.Request.InputStream)
            fields = Web.HttpUtility.ParseQueryString(reader.ReadToEnd())
        End Using
        fields.Add(context.Request.QueryString)
        Dim path As String = context.Request.Url.AbsolutePath
        Dim page As String
        SyncLock Sessions
            Dim session As NameValueCollection = Nothing
            Sessions.TryGetValue(If(fields("sessionid"), ""), session)
            If path = "/soft/showsession.asp" Then
                page = PaymentPage(session, fields, context.Request.HttpMethod = "POST")
            Else
                page = Answer(path, fields, session, context.Request.Url.GetLeftPart(UriPartial.Authority) & "/soft/showsession.asp?sessionid=" & fields("sessionid"))
            End If
        End SyncLock
        Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(page)
        context.Response.ContentType = If(page.StartsWith("<reply>"), "text/xml", "text/html") & "; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Private Function Answer(ByVal path As String, ByVal fields As NameValueCollection, ByVal session As NameValueCollection, ByVal link As String) As String
        If fields("clientid") <> ClientId Then Return XmlReply("FAIL", "Unknown client id")
        If fields("password") <> Password Then Return XmlReply("FAIL", "Wrong password")
        If path = "/soft/createsession.asp" Then
            Dim amount As Decimal
            If Not Decimal.TryParse(fields("amount"), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, amount) Then Return XmlReply("FAIL", "The amount is not a number")
            Dim id As String = Guid.NewGuid().ToString("N")
            Sessions.Add(id, fields)
            Return XmlReply("Success", "", "<sessionid>" & id & "</sessionid>")
        End If
        If session Is Nothing Then Return XmlReply("FAIL", "Unknown session")
        Select Case path
            Case "/soft/checksession.asp"
                Dim until As Date = Now.AddSeconds(Val(fields("wait")))
                While LCase(fields("waitforcompleted")) = "yes" AndAlso session("status") = "" AndAlso Now < until
                    Monitor.Wait(Sessions, 100)
                End While
                If session("status") = "cancelled" Then Return XmlReply("CANCEL", "The session was cancelled")
                If session("status") = "" Then Return XmlReply("TIMEOUT", "Still waiting for payment")
                Return XmlReply("Success", "", String.Concat(From f In Split(ResultFields) Select "<" & f & ">" & Escape(session(f)) & "</" & f & ">"))
            Case "/soft/cancelsession.asp"
                If session("status") <> "" Then Return XmlReply("FAIL", "The session is already " & session("status"))
                session("status") = "cancelled"
                Return XmlReply("Success", "The session is cancelled")
            Case "/soft/sendsession.asp"
                Dim sentTo As New List(Of String)
                If fields("send_email") <> "" Then sentTo.Add("email " & fields("email"))
                If fields("send_sms") <> "" Then sentTo.Add("phone " & fields("phone"))
                If sentTo.Count = 0 Then Return XmlReply("FAIL", "Nothing to send: no email or phone given")
                For Each target As String In sentTo
                    Console.WriteLine("To " & target & ": " & fields("message") & " " & link)
                Next
                Return XmlReply("Success", "Sent to " & String.Join(" and ", sentTo))
        End Select
        Return XmlReply("FAIL", "Unknown request " & path)
    End Function

    ''' <summary>
    ''' The page the payer opens: a form for the card, and once it is posted the payment's outcome.
    ''' </summary>
    Private Function PaymentPage(ByVal session As NameValueCollection, ByVal card As NameValueCollection, ByVal post As Boolean) As String
        If session Is Nothing Then Return Html("This session is unknown.")
        If session("status") <> "" Then Return Html("This session is " & session("status") & ".")
        If Not post Then
            Return Html(Escape(session("formname") & ": " & session("amount") & " for " & session("first_name") & " " & session("last_name")) &
                "<form method=""post"">" & String.Concat(From f In Split("cardnumber expmonth expyear cvv2 cardname") Select f & " <input name=""" & f & """><br>") &
                "<input type=""submit"" value=""Pay""></form>")
        End If
        Dim number As String = If(card("cardnumber"), "")
        Dim expires As Date
        Dim declinestr As String = ""
        If Not Text.RegularExpressions.Regex.IsMatch(number, "^[0-9]{13,19}$") Then
            declinestr = "The card number must have 13 to 19 digits"
        ElseIf Not Luhn(number) Then
            declinestr = "The card number is not valid"
        ElseIf Not Date.TryParseExact(card("expmonth") & "/" & If(Len(card("expyear")) = 2, "20", "") & card("expyear"), "M/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, expires) OrElse expires.AddMonths(1) <= Today Then
            declinestr = "The card has expired"
        End If
        Dim approved As Boolean = declinestr = ""
        Payments += 1
        session("gateid") = CStr(Payments)
        session("approved") = If(approved, "Y", "N")
        session("authcode") = If(approved, AuthCodes.Next(1000000).ToString("000000"), "")
        session("declinestr") = declinestr
        session("last4") = Right(number, 4)
        session("expmonth") = card("expmonth")
        session("expyear") = card("expyear")
        Select Case Left(number, 1)
            Case "4" : session("cardtype") = "VISA"
            Case "5" : session("cardtype") = "MC"
            Case "3" : session("cardtype") = "AMEX"
            Case "6" : session("cardtype") = "DISC"
        End Select
        session("cardname") = card("cardname")
        session("keyed") = "Y"
        session("cvv2reply") = If(card("cvv2") <> "", "M", "")
        session("avsreply") = ""
        session("approvedamt") = If(approved, session("amount"), "0")
        session("tip") = "0"
        session("bal") = ""
        session("corporatecardindicator") = "N"
        session("invoiceno") = session("client_transref")
        session("completed") = "Y"
        session("status") = "completed"
        Return Html(If(approved, "Approved, authorization code " & session("authcode"), "Declined: " & declinestr))
    End Function

    Private Shared Function Luhn(ByVal number As String) As Boolean
        Dim sum As Integer
        For i As Integer = 0 To number.Length - 1
            Dim digit As Integer = AscW(number(number.Length - 1 - i)) - 48
            If i Mod 2 = 1 Then digit = digit * 2 - If(digit > 4, 9, 0)
            sum += digit
        Next
        Return sum Mod 10 = 0
    End Function

    Private Shared Function XmlReply(ByVal response As String, ByVal description As String, Optional ByVal datablock As String = Nothing) As String
        Return "<reply><response>" & response & "</response><description>" & Escape(description) & "</description>" &
            If(datablock Is Nothing, "", "<datablock>" & datablock & "</datablock>") & "</reply>"
    End Function

    Private Shared Function Html(ByVal body As String) As String
        Return "<html><body>" & body & "</body></html>"
    End Function

    Private Shared Function Escape(ByVal text As String) As String
        Return System.Security.SecurityElement.Escape(text)
    End Function
End Class
