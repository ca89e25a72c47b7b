' Stand-in for Yubico's OTP validation server (a sign-in service that can't be had here): answers the page's signed verify requests.
' Usage: mono YubicoValidation.exe <prefix, such as http://127.0.0.1:8081/> <client id> <Base64 key>
Module Program
  Private ClientID As String
  Private Key As Byte()
  Private ReadOnly AcceptedOtps As New HashSet(Of String)

  Sub Main(args As String())
    ClientID = args(1)
    Key = Convert.FromBase64String(args(2))
    Dim Listener As New HttpListener
    Listener.Prefixes.Add(args(0))
    Listener.Start()
    Do
      Dim Context As HttpListenerContext = Listener.GetContext()
      Dim Answer As Byte() = Encoding.ASCII.GetBytes(Verify(Context.Request.QueryString))
      Context.Response.ContentType = "text/plain"
      Context.Response.OutputStream.Write(Answer, 0, Answer.Length)
      Context.Response.Close()
    Loop
  End Sub

  Function Verify(Request As Specialized.NameValueCollection) As String
    Dim Values As New Dictionary(Of String, String)
    For Each Name As String In Request.AllKeys
      If Name <> "h" Then Values(Name) = Request(Name)
    Next

    Dim Status As String = "OK"
    If Request("id") <> ClientID Then
      Status = "NO_SUCH_CLIENT"
    ElseIf Request("h") <> Signature(Values) Then
      Status = "BAD_SIGNATURE"
    ElseIf Not Regex.IsMatch(If(Request("otp"), ""), "^[cbdefghijklnrtuv]{32,48}$") Then
      Status = "BAD_OTP"
    ElseIf Not AcceptedOtps.Add(Request("otp")) Then
      Status = "REPLAYED_OTP"
    End If

    Dim Answer As New Dictionary(Of String, String) From {{"nonce", Request("nonce")}, {"otp", Request("otp")}, {"t", DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'fff")}, {"status", Status}}
    Return "h=" & Signature(Answer) & vbCrLf & String.Join("", Answer.Select(Function(Item) Item.Key & "=" & Item.Value & vbCrLf))
  End Function

  ' HMAC-SHA1 in Base64 over the values sorted by name and joined with &
  Function Signature(Values As Dictionary(Of String, String)) As String
    Dim Text As String = String.Join("&", Values.Keys.OrderBy(Function(Name) Name, StringComparer.Ordinal).Select(Function(Name) Name & "=" & Values(Name)))
    Using Hmac As New HMACSHA1(Key)
      Return Convert.ToBase64String(Hmac.ComputeHash(Encoding.ASCII.GetBytes(Text)))
    End Using
  End Function
End Module
