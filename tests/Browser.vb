' Posts the page's form as a browser does: cookies kept, hidden fields carried, disabled fields and other buttons left out
Public Class Browser
  ''' <summary>
  ''' One client and one cookie container serve every request, so the session cookie from sign-in
  ''' carries over to the pages that follow. Redirects are followed, so Read records the final
  ''' address.
  ''' </summary>
  Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
  Public Property Html As String
  Public Property Url As Uri
  Public Property StatusCode As HttpStatusCode

  ' Signs in through the first factor, which goes on to the YubiKey page
  Public Sub New(Optional UserID As String = "jsmith", Optional Query As String = "")
    Open("/" & Query)
    Post("UserID", UserID, "SignInButton", "Sign In")
  End Sub

  Public Sub Open(Path As String)
    Read(Client.GetAsync(New Uri(New Uri("http://127.0.0.1:8080"), Path)).Result)
  End Sub

  ' Name and value pairs that override the form's own
  Public Sub Post(ParamArray Values() As String)
    Dim Form As Dictionary(Of String, String) = Fields()
    ' Values come as name and value pairs and must be even in number. For example,
    ' Post("__EVENTTARGET", "YubiType", "YubiType", "1") imitates an AutoPostBack change of that
    ' select.
    For i As Integer = 0 To Values.Length - 1 Step 2
      Form(Values(i)) = Values(i + 1)
    Next
    ' The action is decoded and resolved against the current Url. When no form is found the action
    ' is empty, and the post goes back to Url itself.
    Dim Action As String = WebUtility.HtmlDecode(Regex.Match(Html, "<form[^>]* action=""([^""]*)""").Groups(1).Value)
    Read(Client.PostAsync(New Uri(Url, Action), New FormUrlEncodedContent(Form)).Result)
  End Sub

  ' Posts as the page's script does for an async postback of Target; carries on the hidden fields that come back and returns the updated panels' contents
  Public Function AsyncPost(Target As String) As Dictionary(Of String, String)
    Dim Form As Dictionary(Of String, String) = Fields()
    ' Names the script manager and the control as an async postback does. With the X-MicrosoftAjax
    ' header, the server answers with a delta rather than a whole page.
    Form("RadScriptManager1") = "RadScriptManager1|" & Target
    Form("__EVENTTARGET") = Target
    Form("__ASYNCPOST") = "true"
    Dim Request As New HttpRequestMessage(HttpMethod.Post, Url) With {.Content = New FormUrlEncodedContent(Form)}
    Request.Headers.Add("X-MicrosoftAjax", "Delta=true")
    Dim Delta As String = Client.SendAsync(Request).Result.Content.ReadAsStringAsync().Result

    Dim Panels As New Dictionary(Of String, String)
    Dim Position As Integer = 0
    Do While Position < Delta.Length ' length|type|id|content|
      Dim Parts() As String = Delta.Substring(Position).Split({"|"c}, 4)
      ' The split stops at four parts so the content may hold pipes, and the length field then
      ' cuts the content exactly. For example, in 3|updatePanel|P|abc| the content is abc and
      ' Position moves by 1 + 11 + 1 + 4 + 3 = 20.
      Dim Content As String = Parts(3).Substring(0, CInt(Parts(0)))
      If Parts(1) = "updatePanel" Then Panels(Parts(2)) = Content
      ' Hidden fields such as view state are written back into Html so the next post carries them.
      ' This relies on value following id directly in the input tag. Url, StatusCode and the rest
      ' of Html stay as they were.
      If Parts(1) = "hiddenField" Then Html = Regex.Replace(Html, "(<input[^>]* id=""" & Parts(2) & """ value="")[^""]*", Function(Found) Found.Groups(1).Value & WebUtility.HtmlEncode(Content))
      Position += Parts(0).Length + Parts(1).Length + Parts(2).Length + 4 + Content.Length
    Loop
    Return Panels
  End Function

  Private Sub Read(Response As HttpResponseMessage)
    StatusCode = Response.StatusCode
    Url = Response.RequestMessage.RequestUri
    Html = Response.Content.ReadAsStringAsync().Result
  End Sub

  Public Function Fields() As Dictionary(Of String, String)
    Dim Form As New Dictionary(Of String, String)
    For Each Input As Match In Regex.Matches(Html, "<input\b[^>]*>")
      Dim Type As String = Attribute(Input.Value, "type")
      ' Every other input is kept, and a later field with the same name overwrites an earlier one.
      If Attribute(Input.Value, "disabled") Is Nothing AndAlso Type <> "submit" AndAlso Type <> "image" Then Form(Attribute(Input.Value, "name")) = If(Attribute(Input.Value, "value"), "")
    Next
    For Each List As Match In Regex.Matches(Html, "<select\b[^>]*>.*?</select>", RegexOptions.Singleline)
      If Attribute(List.Value, "disabled") Is Nothing Then Form(Attribute(List.Value, "name")) = SelectedValue(List.Value)
    Next
    Return Form
  End Function

  ' The element's opening tag, or its whole text where it has one
  Public Function Element(ID As String) As String
    ' Needs a space before id. The lazy match ends at the first closing tag with that name, so
    ' nested tags of the same name cut the text short, and an input yields only its tag.
    Return Regex.Match(Html, "<(\w+)[^>]* id=""" & ID & """[^>]*>(.*?</\1>)?", RegexOptions.Singleline).Value
  End Function

  Public Function Value(ID As String) As String
    Dim Tag As String = Element(ID)
    Return If(Tag.StartsWith("<select"), SelectedValue(Tag), Attribute(Tag, "value"))
  End Function

  Public Function Enabled(ID As String) As Boolean
    Return Attribute(Element(ID), "disabled") Is Nothing
  End Function

  Public Function Text(ID As String) As String
    Return WebUtility.HtmlDecode(Regex.Replace(Element(ID), "<[^>]*>", "")).Trim()
  End Function

  Public Shared Function Attribute(Tag As String, Name As String) As String
    ' Searches only up to the first >, for Name="..." in double quotes after whitespace. A missing
    ' attribute gives Nothing, and a tag without > makes Substring throw, which is what happens
    ' when Element finds nothing.
    Dim Found As Match = Regex.Match(Tag.Substring(0, Tag.IndexOf(">"c)), "\s" & Name & "=""([^""]*)""")
    Return If(Found.Success, WebUtility.HtmlDecode(Found.Groups(1).Value), Nothing)
  End Function

  Private Shared Function SelectedValue(List As String) As String
    Dim Options As MatchCollection = Regex.Matches(List, "<option[^>]*>")
    For Each Item As Match In Options
      If Attribute(Item.Value, "selected") IsNot Nothing Then Return Attribute(Item.Value, "value")
    Next
    ' When no option is marked selected, the first option counts, as a browser does.
    Return Attribute(Options(0).Value, "value")
  End Function
End Class

' The site's database, to set up and read back what the page stores
Public Module Database
  Public Function Query(SQL As String, ParamArray Values() As Object) As Object
    ' The path climbs from the test binary's folder to the site's own database file. ExecuteScalar
    ' returns the first column of the first row, and SQLite integers arrive as Long, hence 1L in
    ' the tests.
    Using Connection As New SqliteConnection("Data Source=" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/App_Data/security.db")), Command As New SqliteCommand(SQL, Connection)
      For i As Integer = 0 To Values.Length - 1
        Command.Parameters.AddWithValue("@p" & i, Values(i))
      Next
      Connection.Open()
      Return Command.ExecuteScalar()
    End Using
  End Function
End Module
