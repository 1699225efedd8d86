''' <summary>
''' Sends form-encoded text by HTTP POST and returns the response body as a string, or an empty
''' string when any exception occurs, because both post functions write the error message to debug
''' output instead of rethrowing. HttpPost uses a WebClient after forcing TLS 1.2, while
''' HTTPTimedPost builds an HttpWebRequest with HTTP/1.0, a fixed user agent and a bounded timeout.
''' URLEncode produces output that is entirely ASCII, so it passes through the ASCII conversion both
''' posts apply to the body.
''' </summary>
Module modSecureSession
    Public Function HttpPost(ByVal sURL As String, ByVal sPostData As String) As String
        Dim sResult As String = ""
        Try
            Using WebClient As Net.WebClient = New Net.WebClient()
                ' This setting is process-wide, so it affects every later connection, not just
                ' this client.
                Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

                WebClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                ' The reply is decoded as UTF-8 whatever charset the server declares.
                sResult = System.Text.Encoding.UTF8.GetString(WebClient.UploadData(sURL, "POST", System.Text.Encoding.ASCII.GetBytes(sPostData)))

            End Using
        Catch ex As Net.WebException
            Debug.WriteLine(ex.Message)
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try
        Return (sResult)
    End Function


    Function HTTPTimedPost(ByVal sURL As String, ByVal PostData As String, Seconds As Integer) As String
        Dim myWebRequest As Net.HttpWebRequest
        Dim myWebResponse As Net.HttpWebResponse = Nothing
        Dim myReader As IO.StreamReader
        Dim PostStream As IO.Stream
        Dim bytes() As Byte
        Dim sResult As String = ""

        Try
            ' Create returns a general WebRequest, which is converted to HttpWebRequest on
            ' assignment, so a URL without an http or https scheme throws here and is caught
            ' below.
            myWebRequest = Net.WebRequest.Create(sURL)
            bytes = System.Text.Encoding.ASCII.GetBytes(PostData)


            myWebRequest.Method = "POST"
            myWebRequest.UnsafeAuthenticatedConnectionSharing = True
            myWebRequest.UserAgent = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.0; MSIE 7.0; Windows NT 5.1; .NET CLR 2.0.50727; .NET CLR 1.1.4322)"
            myWebRequest.ProtocolVersion = Net.HttpVersion.Version10

            myWebRequest.ContentType = "application/x-www-form-urlencoded"
            ' The length comes from the byte array because ASCII encoding yields exactly one byte
            ' per character.
            myWebRequest.ContentLength = bytes.Length

            ' Clamps the limit to 1..600 seconds before converting to milliseconds, so 0 becomes
            ' 1000 ms and 30 becomes 30000 ms. It is set before the connection is opened.
            If Seconds < 1 Then Seconds = 1
            If Seconds > 600 Then Seconds = 600
            myWebRequest.Timeout = Seconds * 1000

            PostStream = myWebRequest.GetRequestStream()
            PostStream.Write(bytes, 0, bytes.Length)
            PostStream.Close()


            myWebResponse = myWebRequest.GetResponse()
            PostStream = myWebResponse.GetResponseStream
            myReader = New IO.StreamReader(PostStream)

            ' StreamReader decodes as UTF-8 unless a byte order mark says otherwise.
            sResult = myReader.ReadToEnd
            PostStream.Close()

        Catch ex As Net.WebException
            ' An error status still carries a response, which holds the connection until closed.
            If ex.Response IsNot Nothing Then ex.Response.Close()
            Debug.WriteLine(ex.Message)
        Catch ex As Exception

            Debug.WriteLine(ex.Message)
        Finally
            If myWebResponse IsNot Nothing Then myWebResponse.Close()
        End Try

        myWebRequest = Nothing
        myWebResponse = Nothing

        Return sResult
    End Function

    Function URLEncode(ByVal StringToEncode As String) As String
        Dim TempAns As String = ""
        Dim CurChr As Integer
        Dim c As Char
        CurChr = 1
        ' Mid is 1-based, so CurChr runs from 1 to Len, and an empty or Nothing input skips the
        ' loop and returns "".
        Do Until CurChr - 1 = Len(StringToEncode)
            c = Mid(StringToEncode, CurChr, 1)
            Select Case AscW(c)
                ' Only ASCII digits and letters pass through unchanged, so "a b&" becomes "a+b%26"
                ' and even "-" or "." is percent-encoded.
                Case 48 To 57, 65 To 90, 97 To 122
                    TempAns = TempAns & c
                Case 32
                    TempAns = TempAns & "+"
                Case Else
                    ' Writes two hex digits per UTF-8 byte of the character, left padded with zero,
                    ' so a tab (9) becomes "%09" and U+00E9 becomes "%C3%A9".
                    For Each b As Byte In System.Text.Encoding.UTF8.GetBytes(c)
                        TempAns = TempAns & "%" & Right("00" & Hex(b), 2)
                    Next
            End Select
            CurChr = CurChr + 1
        Loop
        URLEncode = TempAns
    End Function

End Module
