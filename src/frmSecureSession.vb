''' <summary>
''' The program's one window: an input for each value that the SecureSession calls take, a button
''' for each call and one results box. One SecureSession lives as long as the form.
''' </summary>
Public Class frmSecureSession
    Inherits Form

    ''' <summary>
    ''' Every button acts on this one instance, so Show Session builds its link from whatever
    ''' SessionID and ShowSessionURL the earlier calls left in it.
    ''' </summary>
    Private ReadOnly Session As New SecureSession
    Private ReadOnly txtResults As New TextBox With {.Name = "txtResults", .Multiline = True, .ReadOnly = True,
        .ScrollBars = ScrollBars.Vertical, .Location = New Point(380, 40), .Size = New Size(480, 470)}

    Public Sub New()
        Text = "Secure Session"
        ClientSize = New Size(870, 520)
        Dim y As Integer = 10
        ' Split with no delimiter splits on spaces. Each name becomes both the label text and the
        ' TextBox's Name, which Input and the tests use to find the box, so it must match the
        ' strings used in Button_Click. Twenty rows 25 pixels apart put the last box at y = 485,
        ' inside the 520-pixel client area.
        For Each name As String In Split("clientid siteid priceid password formname transtype amount first_name last_name address city state zip Phone Email client_transref MyCustomField wait waitforcompleted message")
            Controls.Add(New Label With {.Text = name, .Location = New Point(10, y + 3), .Size = New Size(118, 20)})
            Controls.Add(New TextBox With {.Name = name, .Location = New Point(130, y), .Width = 240})
            y += 25
        Next
        Dim x As Integer = 380
        For Each caption As String In {"Create Session", "Show Session", "Check Session", "Cancel Session", "Send Session"}
            ' The Name drops the spaces, so "Create Session" becomes "btnCreateSession", the name
            ' the form test clicks; Button_Click goes by the Text instead.
            Dim button As New Button With {.Name = "btn" & Replace(caption, " ", ""), .Text = caption, .Location = New Point(x, 8), .Width = 96}
            AddHandler button.Click, AddressOf Button_Click
            Controls.Add(button)
            x += 98
        Next
        Controls.Add(txtResults)
    End Sub

    Private Function Input(ByVal name As String) As String
        ' A name that no control has gives Nothing here, so the Text access throws.
        Return Controls(name).Text
    End Function

    Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim fields As String = ""
        With Session
            Select Case CType(sender, Button).Text
                Case "Create Session"
                    ' Val reads the leading number and gives 0 for empty or non-numeric text:
                    ' "12ab" gives 12 and "" gives 0.
                    .SessionInitialize(Val(Input("clientid")), Val(Input("siteid")), Val(Input("priceid")), Input("password"))
                    .first_name = Input("first_name")
                    .last_name = Input("last_name")
                    .address = Input("address")
                    .city = Input("city")
                    .state = Input("state")
                    .zip = Input("zip")
                    .Phone = Input("Phone")
                    .Email = Input("Email")
                    .client_transref = Input("client_transref")
                    .MyCustomField = Input("MyCustomField")
                    ' Val takes only a point as the decimal mark, whatever the regional setting:
                    ' "12.50" gives 12.5, but "12,50" gives 12.
                    .CreateSession(Input("formname"), Input("transtype"), Val(Input("amount")))
                Case "Show Session"
                    Dim url As String = .ShowSessionURL & "?sessionid=" & .SessionID
                    If Environment.OSVersion.Platform = PlatformID.Unix Then Process.Start("xdg-open", url) Else Process.Start(url)
                    ' Returning here skips the refresh below, so the results box keeps what the
                    ' previous call showed.
                    Return
                Case "Check Session"
                    .CheckSession(Val(Input("wait")), Input("waitforcompleted"))
                    ' The leading space separates these names from "SessionID" when the two
                    ' strings are joined below; without it the lookup would ask for a field named
                    ' SessionIDcompleted.
                    fields = " completed approved gateid avsreply cvv2reply transtype authcode approvedamt tip declinestr bal last4 expmonth expyear cardtype cardname keyed corporatecardindicator invoiceno MyCustomField"
                Case "Cancel Session"
                    .CancelSession()
                Case "Send Session"
                    .SendSession(Input("message"), Input("Phone"), Input("Email"))
            End Select
        End With
        txtResults.Text = ""
        For Each field As String In Split("replytext description SessionID" & fields)
            ' GetField finds only public fields, so each name must be a public field of
            ' SecureSession; a property or an unknown name gives Nothing, and GetValue then
            ' throws.
            txtResults.AppendText(field & " = " & GetType(SecureSession).GetField(field).GetValue(Session) & vbCrLf)
        Next
    End Sub
End Class
