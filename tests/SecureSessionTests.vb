Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Each job through SecureSession as the program calls it, against the stand-in server on a
''' loopback port.
''' </summary>
Public Class SecureSessionTests
    Private Const Port As Integer = 18088
    Private Shared ReadOnly Server As New Stubs.SessionServer(Port, "1001", "secret")

    Public Sub New()
        ' xUnit builds a new instance for each test, so this runs before every test and undoes the
        ' unreachable address that the unreadable-reply test sets.
        Global.SecureSessionVBClasses.My.MySettings.Default("ServerURL") = "http://127.0.0.1:" & Port
    End Sub

    Private Shared Function Created(Optional ByVal password As String = "secret") As SecureSession
        Dim session As New SecureSession
        session.SessionInitialize(1001, 2, 3, password)
        session.client_transref = "INV-7"
        session.CreateSession("Shop", "SALE", 1234.5)
        Return session
    End Function

    ' Posts the card to the session's payment page as the payer's browser does.
    Private Shared Function Pay(ByVal session As SecureSession, ByVal cardnumber As String) As String
        ' An expiry of 12/2099 is never past, so only the card number decides approval; "+" stands
        ' for a space in form encoding.
        Return HttpPost(session.ShowSessionURL & "?sessionid=" & session.SessionID, "cardnumber=" & cardnumber & "&expmonth=12&expyear=2099&cvv2=123&cardname=Pat+Payer")
    End Function

    <Fact>
    Public Sub CreateSession_GivesSessionIdOrTheServersFailure()
        Dim session As SecureSession = Created()
        Assert.Equal("Success", session.replytext)
        Assert.Matches("^[0-9a-f]{32}$", session.SessionID)

        Dim refused As SecureSession = Created("wrong")
        Assert.Equal("FAIL", refused.replytext)
        Assert.Equal("Wrong password", refused.description)
        Assert.Equal("", refused.SessionID)

        ' The amount reaches the server with a point whatever the regional setting.
        Dim culture As Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim german As SecureSession = Created()
            Assert.Contains("Shop: 1234.50 for", New Net.WebClient().DownloadString(german.ShowSessionURL & "?sessionid=" & german.SessionID))
        Finally
            ' Restored in Finally so that a failing assertion does not leave later tests on the
            ' German culture.
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub CheckSession_WaitsForThePaymentAndReportsIt()
        Dim session As SecureSession = Created()
        ' A wait of 0 with "no" returns at once, and nothing has paid yet, so the answer is
        ' TIMEOUT.
        session.CheckSession(0, "no")
        Assert.Equal("TIMEOUT", session.replytext)

        ' The payment is posted from another thread half a second later, while CheckSession waits
        ' up to 10 seconds on this thread.
        Dim payment As Task(Of String) = Task.Run(Function()
                                                      Thread.Sleep(500)
                                                      ' This number passes the Luhn check: doubling every
                                                      ' second digit from the right turns the 4 into 8 and
                                                      ' seven 1s into 2s, and 8 + 14 + the eight undoubled
                                                      ' 1s makes 30, a multiple of 10. Its leading 4 makes
                                                      ' it VISA.
                                                      Return Pay(session, "4111111111111111")
                                                  End Function)
        session.CheckSession(10, "yes")
        Assert.Contains("Approved", payment.Result)
        Assert.Equal("Success", session.replytext)
        Assert.Equal("Y", session.approved)
        Assert.Equal("1234.50", session.approvedamt)
        Assert.Equal("1111", session.last4)
        Assert.Equal("VISA", session.cardtype)
        Assert.Equal("INV-7", session.invoiceno)

        Dim declined As SecureSession = Created()
        Pay(declined, "4111111111111112")
        declined.CheckSession(0, "no")
        Assert.Equal("N", declined.approved)
        Assert.Equal("The card number is not valid", declined.declinestr)
    End Sub

    <Fact>
    Public Sub CheckSession_MarksAnUnreadableReplyAsError()
        Global.SecureSessionVBClasses.My.MySettings.Default("ServerURL") = "http://127.0.0.1:1"
        Dim session As New SecureSession
        session.SessionInitialize(1001, 2, 3, "secret")
        session.CheckSession(0, "no")
        Assert.Equal("Error", session.replytext)
        Assert.Equal("E", session.approved)
        Assert.StartsWith("Cannot Load XML Response", session.description)
    End Sub

    <Fact>
    Public Sub CancelSession_ShowsTheAnswerAndALaterCheckSaysCancel()
        Dim session As SecureSession = Created()
        ' CancelSession is expected to open a window and not return until it closes. This task
        ' polls for the first open form and closes it through Invoke on the thread that owns it.
        Dim closer As Task = Task.Run(Sub()
                                          Do While Application.OpenForms.Count = 0
                                              Thread.Sleep(100)
                                          Loop
                                          Dim box As Form = Application.OpenForms(0)
                                          box.Invoke(Sub() box.Close())
                                      End Sub)
        session.CancelSession()
        Assert.True(closer.Wait(10000))
        Assert.Equal("Success", session.replytext)
        session.CheckSession(0, "no")
        Assert.Equal("CANCEL", session.replytext)
    End Sub

    <Fact>
    Public Sub SendSession_NeedsAnEmailOrAPhone()
        Dim session As SecureSession = Created()
        session.SendSession("Pay here", "555 0100", "payer@example.com")
        Assert.Equal("Success", session.replytext)
        Assert.Equal("Sent to email payer@example.com and phone 555 0100", session.description)

        session.SendSession("Pay here", "", "")
        Assert.Equal("FAIL", session.replytext)
    End Sub

    <Fact>
    Public Sub Form_CreateSession_ShowsTheNewSession()
        Using form As New frmSecureSession
            ' PerformClick raises Click only on a button that can be selected, and that needs the
            ' form to be shown.
            form.Show()
            form.Controls("clientid").Text = "1001"
            form.Controls("password").Text = "secret"
            form.Controls("amount").Text = "5"
            CType(form.Controls("btnCreateSession"), Button).PerformClick()
            Assert.Contains("replytext = Success", form.Controls("txtResults").Text)
            Assert.Matches("SessionID = [0-9a-f]{32}", form.Controls("txtResults").Text)
        End Using
    End Sub

    <Fact>
    Public Sub URLEncode_KeepsLettersAndDigitsAndEscapesTheRest()
        ' The space becomes "+", and "&", "=", tab and "." become %26, %3D, %09 and %2E, their
        ' character codes in hexadecimal.
        Assert.Equal("Ab9+%26%3D%09%2E", URLEncode("Ab9 &=" & vbTab & "."))
        Assert.Equal("", URLEncode(""))
    End Sub
End Class
