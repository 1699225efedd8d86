' Talks to a remote payment-session service: each method builds a form-encoded request, posts it,
' and parses the XML reply into this object's public fields. SessionInitialize must run first,
' because it sets the endpoint URLs and the credentials that every later request sends.
' CreateSession stores the SessionID that CheckSession, CancelSession and SendSession send back to
' the service. Every request sets replytext and description from /reply/response and
' /reply/description. An unreadable reply sets replytext to "Error". CheckSession also fills the
' card and result fields.
Imports System.Xml
Class SecureSession
    ''' <summary>
    ''' Set by SessionInitialize. Clientid and password go into every request; siteid and priceid go
    ''' only into CreateSession.
    ''' </summary>
    Public SessionClientid As Integer
    Public SessionSiteid As Integer
    Public SessionPriceid As Integer
    Public SessionPassword As String
    ''' <summary>
    ''' All five URLs share one base and differ only in the path appended by SessionInitialize.
    ''' </summary>
    Public CreateSessionURL As String
    Public CheckSessionURL As String
    Public ShowSessionURL As String
    Public CancelSessionURL As String
    Public SendSessionURL As String
    ''' <summary>
    ''' Stays empty until CreateSession gets a "Success" reply. The other requests send whatever
    ''' value it holds, including an empty one.
    ''' </summary>
    Public SessionID As String
    ''' <summary>
    ''' Every request overwrites replytext and description, so they describe only the most recent
    ''' call.
    ''' </summary>
    Public replytext As String
    Public description As String
    ''' <summary>
    ''' CreateSession reads these customer fields as they stand, so the caller sets them first;
    ''' unset Strings are Nothing.
    ''' </summary>
    Public first_name As String
    Public last_name As String
    Public address As String
    Public city As String
    Public state As String
    Public zip As String
    Public Phone As String
    Public Email As String
    Public client_transref As String
    Public MyCustomField As String
    ''' <summary>
    ''' CheckSession fills these from the reply's datablock. It never resets completed, authcode,
    ''' transtype, keyed, corporatecardindicator or invoiceno, so these can keep values from an
    ''' earlier check.
    ''' </summary>
    Public completed As String
    Public approved As String
    Public gateid As String
    Public avsreply As String
    Public cvv2reply As String
    Public transtype As String
    Public authcode As String
    Public approvedamt As String
    Public tip As String
    Public declinestr As String
    Public bal As String
    Public last4 As String
    Public expmonth As String
    Public expyear As String
    Public cardtype As String
    Public cardname As String
    Public keyed As String
    Public corporatecardindicator As String
    Public invoiceno As String
    ''' <summary>
    ''' Builds the endpoint URLs and stores the credentials; it sends no request.
    ''' </summary>
    Public Sub SessionInitialize(ByVal clientid As Integer, ByVal siteid As Integer, ByVal priceid As Integer, ByVal password As String)
        Dim url As String
        url = "https://stats.slimcd.com"
        ' A non-empty ServerURL setting replaces the built-in base. The paths are appended
        ' directly, so a base ending in "/" yields a double slash.
        If My.Settings.ServerURL <> "" Then url = My.Settings.ServerURL
        CreateSessionURL = url + "/soft/createsession.asp"
        CheckSessionURL = url + "/soft/checksession.asp"
        ShowSessionURL = url + "/soft/showsession.asp"
        CancelSessionURL = url + "/soft/cancelsession.asp"
        SendSessionURL = url + "/soft/sendsession.asp"
        SessionClientid = clientid
        SessionSiteid = siteid
        SessionPriceid = priceid
        SessionPassword = password
        ' Clears the reply from any earlier session on this object.
        replytext = ""
        description = ""
    End Sub
    Public Sub SessionClose()

    End Sub
    ''' <summary>
    ''' Requests a new session for the given form and amount, and stores the returned session ID in
    ''' SessionID.
    ''' </summary>
    Public Sub CreateSession(ByVal formname As String, ByVal transtype As String, ByVal Amount As Double)
        Dim data As String
        Dim retval As String
        Dim XMLDoc As New XmlDocument
        XMLDoc.XmlResolver = Nothing
        ' Each pair is appended as name=encoded value joined by "&", so the values go out in this
        ' order.
        data = "clientid=" & URLEncode(SessionClientid)
        data = data & "&siteid=" & URLEncode(SessionSiteid)
        data = data & "&priceid=" & URLEncode(SessionPriceid)
        data = data & "&password=" & URLEncode(SessionPassword)
        data = data & "&formname=" & URLEncode(formname)
        data = data & "&transtype=" & URLEncode(transtype)
        ' Two decimals with a point whatever the regional setting, and no leading digit or grouping.
        ' For example, 1234.5 gives "1234.50", 0.5 gives ".50" and -5 gives "-5.00".
        data = data & "&amount=" & URLEncode(Amount.ToString("#.00", Globalization.CultureInfo.InvariantCulture))
        data = data & "&first_name=" & URLEncode(first_name)
        data = data & "&last_name=" & URLEncode(last_name)
        data = data & "&address=" & URLEncode(address)
        data = data & "&city=" & URLEncode(city)
        data = data & "&state=" & URLEncode(state)
        data = data & "&zip=" & URLEncode(zip)
        data = data & "&phone=" & URLEncode(Phone)
        data = data & "&email=" & URLEncode(Email)
        data = data & "&client_transref=" & URLEncode(client_transref)
        data = data & "&MyCustomField=" & URLEncode(MyCustomField)
        retval = HttpPost(CreateSessionURL, data)
        ' Set before parsing, so a failed call never leaves a SessionID from an earlier session.
        ' "Unknown" is replaced whether the parse succeeds or fails.
        replytext = "Unknown"
        SessionID = ""
        description = ""
        Try
            XMLDoc.LoadXml(retval)
            ' If a node is missing, Item(0) is Nothing and reading InnerText throws; the Catch
            ' below turns that into replytext "Error".
            replytext = XMLDoc.DocumentElement.SelectNodes("/reply/response").Item(0).InnerText
            description = XMLDoc.DocumentElement.SelectNodes("/reply/description").Item(0).InnerText
            ' The comparison is exact and case-sensitive; only "Success" makes the reply's
            ' sessionid element required and clears description.
            If replytext = "Success" Then
                SessionID = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/sessionid").Item(0).InnerText
                description = ""
            End If
            ' For example, a reply of "Fail" with an empty description gets "(unknown error)". So
            ' does "Success" with an empty sessionid.
            If SessionID = "" And description = "" Then description = "(unknown error)"
        Catch ex As Exception
            replytext = "Error"
            ' Inside a Catch block, Err.Description holds the message of the caught exception.
            description = "Cannot Load XML Response:" & Err.Description
        End Try
        XMLDoc = Nothing
    End Sub
    ''' <summary>
    ''' Asks for the state and result of the current session, passing the wait values through
    ''' unchanged.
    ''' </summary>
    Public Sub CheckSession(ByVal waitvalue As Integer, ByVal waitforcomplete As String)
        Dim data As String
        Dim retval As String
        Dim XMLDoc As New XmlDocument
        XMLDoc.XmlResolver = Nothing
        ' These fields are cleared first, so a reply without a datablock leaves them empty. The
        ' two amounts are set to "0" instead.
        approved = ""
        gateid = ""
        avsreply = ""
        cvv2reply = ""
        approvedamt = "0"
        tip = "0"
        declinestr = ""
        bal = ""
        last4 = ""
        expmonth = ""
        expyear = ""
        cardtype = ""
        cardname = ""
        MyCustomField = ""
        data = "sessionid=" & URLEncode(SessionID)
        data = data & "&clientid=" & URLEncode(SessionClientid)
        data = data & "&password=" & URLEncode(SessionPassword)
        data = data & "&wait=" & URLEncode(waitvalue)
        data = data & "&waitforcompleted=" & URLEncode(waitforcomplete)
        data = data & "&MyCustomField="
        ' This call takes an extra argument, 23, that the other requests' HttpPost does not.
        retval = HTTPTimedPost(CheckSessionURL, data, 23)
        Try
            XMLDoc.LoadXml(retval)
            replytext = XMLDoc.DocumentElement.SelectNodes("/reply/response").Item(0).InnerText
            description = XMLDoc.DocumentElement.SelectNodes("/reply/description").Item(0).InnerText
            ' Stays "0" when the reply parses but carries no approval data.
            gateid = "0"
            ' The tags are searched for in the raw reply text. If any listed child node is
            ' missing, the exception stops the reads part-way, and the fields already read keep
            ' their new values.
            If InStr(retval, "<datablock>") > 0 Then
                If InStr(retval, "<approved>") > 0 Then
                    gateid = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/gateid").Item(0).InnerText
                    completed = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/completed").Item(0).InnerText
                    approved = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/approved").Item(0).InnerText
                    authcode = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/authcode").Item(0).InnerText
                    declinestr = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/declinestr").Item(0).InnerText
                    avsreply = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/avsreply").Item(0).InnerText
                    cvv2reply = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/cvv2reply").Item(0).InnerText
                    ' After a datablock is read, these two are never empty; they stay empty when
                    ' no datablock is read.
                    If avsreply = "" Then avsreply = " "
                    If cvv2reply = "" Then cvv2reply = " "
                    corporatecardindicator = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/corporatecardindicator").Item(0).InnerText
                    invoiceno = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/invoiceno").Item(0).InnerText
                    approvedamt = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/approvedamt").Item(0).InnerText
                    bal = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/bal").Item(0).InnerText
                    transtype = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/transtype").Item(0).InnerText
                    cardtype = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/cardtype").Item(0).InnerText
                    cardname = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/cardname").Item(0).InnerText
                    last4 = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/last4").Item(0).InnerText
                    approvedamt = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/approvedamt").Item(0).InnerText
                    tip = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/tip").Item(0).InnerText
                    bal = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/bal").Item(0).InnerText
                    keyed = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/keyed").Item(0).InnerText
                    expmonth = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/expmonth").Item(0).InnerText
                    expyear = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/expyear").Item(0).InnerText
                    MyCustomField = XMLDoc.DocumentElement.SelectNodes("/reply/datablock/MyCustomField").Item(0).InnerText
                End If
            End If
        Catch ex As Exception
            replytext = "Error"
            ' "E" marks a reply that could not be parsed, apart from any approved value the
            ' service sends.
            approved = "E"
            description = "Cannot Load XML Response:" & Err.Description
        End Try
        ' The match ignores case. For example, an empty response and description with an empty
        ' declinestr end as replytext "Error" and description "(unknown error)". A non-empty
        ' unrecognised response such as "Pending" keeps its text.
        Select Case UCase(replytext)
            Case "SUCCESS", "FAIL", "ERROR", "TIMEOUT", "CANCEL"
            Case Else
                If replytext = "" Then replytext = "Error"
                If description = "" Then description = declinestr
                If description = "" Then description = "(unknown error)"
        End Select
        XMLDoc = Nothing
    End Sub
    ''' <summary>
    ''' Asks the service to cancel the current SessionID, then shows the outcome in a message box.
    ''' </summary>
    Public Sub CancelSession()
        Dim data As String
        Dim retval As String
        Dim XMLDoc As New XmlDocument
        XMLDoc.XmlResolver = Nothing
        data = "clientid=" & URLEncode(SessionClientid)
        data = data & "&password=" & URLEncode(SessionPassword)
        data = data & "&sessionid=" & URLEncode(SessionID)
        retval = HttpPost(CancelSessionURL, data)
        replytext = ""
        description = ""
        Try
            XMLDoc.LoadXml(retval)
            replytext = XMLDoc.DocumentElement.SelectNodes("/reply/response").Item(0).InnerText
            description = XMLDoc.DocumentElement.SelectNodes("/reply/description").Item(0).InnerText
        Catch ex As Exception
            replytext = "Error"
            description = "Cannot Load XML Response:" & Err.Description
        End Try
        XMLDoc = Nothing
        ' MsgBox is modal, so this call does not return until the user closes the box.
        MsgBox("CancelSession result=" & replytext & vbNewLine & description)
    End Sub
    ''' <summary>
    ''' The Phone and Email parameters hide the fields of the same names, so the values come only
    ''' from the arguments.
    ''' </summary>
    Public Sub SendSession(ByRef message As String, ByRef Phone As String, ByRef Email As String)
        Dim data As String
        Dim retval As String
        Dim XMLDoc As New XmlDocument
        XMLDoc.XmlResolver = Nothing
        data = "clientid=" & URLEncode(SessionClientid)
        data = data & "&password=" & URLEncode(SessionPassword)
        data = data & "&sessionid=" & URLEncode(SessionID)
        data = data & "&message=" & URLEncode(message)
        ' Each channel's flag and address are added only when that argument is non-empty. Both may
        ' be sent; with neither, only the message goes out.
        If Email <> "" Then data = data & "&send_email=1" & "&email=" & URLEncode(Email)
        If Phone <> "" Then data = data & "&send_sms=1" & "&phone=" & URLEncode(Phone)
        retval = HttpPost(SendSessionURL, data)
        ' Cleared first, so a call whose parse fails part-way still leaves no reply from an
        ' earlier call.
        replytext = ""
        description = ""
        Try
            XMLDoc.LoadXml(retval)
            replytext = XMLDoc.DocumentElement.SelectNodes("/reply/response").Item(0).InnerText
            description = XMLDoc.DocumentElement.SelectNodes("/reply/description").Item(0).InnerText
        Catch ex As Exception
            replytext = "Error"
            description = "Cannot Load XML Response:" & Err.Description
        End Try
        XMLDoc = Nothing
    End Sub
End Class
