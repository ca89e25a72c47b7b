<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The YubiKey page, through the site as a browser posts it
Public Class PageTests
  ''' <summary>
  ''' These are two forms of one HOTP secret. Posting the hex form must leave the Base32 form
  ''' stored, and HotpCode computes from the Base32 form.
  ''' </summary>
  Const HotpHexSecret As String = "3132333435363738393031323334353637383930"
  Const HotpBase32Secret As String = "GEZDGNBVGY3TQOJQGEZDGNBVGY3TQOJQ"

  ''' <summary>
  ''' xUnit builds a new instance for each test, so every test starts from the same user and
  ''' settings rows. Parallel runs are off because all tests share one database file.
  ''' </summary>
  Public Sub New()
    Query("UPDATE Users SET YubiType = 0, YubiTOTPTimeStep = 30, YubiTOTPClockDrift = 0, YubiHOTPUserCounter = 0, YubiHOTPOTPDigits = 6, YubiSecretKey = '', LastLoginDate = NULL")
    Query("UPDATE SystemSettings SET MaintenanceMode = 0, BackgroundFileName = ''")
  End Sub

  Private Shared Function TotpCode(Secret As String, Optional Ahead As Integer = 0) As String
    ' Otp.NET's defaults here are a 30-second step, six digits and SHA-1. Ahead moves the clock,
    ' so 480 seconds is 16 steps ahead.
    Return New Totp(Base32Encoding.ToBytes(Secret)).ComputeTotp(DateTime.UtcNow.AddSeconds(Ahead))
  End Function

  Private Shared Function HotpCode(Counter As Integer) As String
    Return New Hotp(Base32Encoding.ToBytes(HotpBase32Secret)).ComputeHOTP(Counter)
  End Function

  Private Shared Function TotpBrowser() As Browser
    ' Signs in, switches YubiType to 1 by an AutoPostBack, then clicks Generate, leaving a fresh
    ' secret in YubiSecretKey. The order matters because Generate is disabled under some types.
    Dim Page As New Browser
    Page.Post("__EVENTTARGET", "YubiType", "YubiType", "1")
    Page.Post("GenerateYubiKeyOTPSecretButton", "Generate")
    Return Page
  End Function

  <Fact>
  Public Sub OpenPageShowsSettingsAndStoredType()
    ' Type 2 is the type whose HOTP counter field is enabled while its TOTP fields and Generate
    ' button are not, as the asserts below check.
    Query("UPDATE Users SET YubiType = 2, YubiHOTPUserCounter = 7, YubiHOTPOTPDigits = 8 WHERE UserID = 'jsmith'")
    Query("UPDATE SystemSettings SET BackgroundFileName = 'background.jpg'")
    Dim Page As New Browser
    Assert.Matches("<title>\s*Security\s*</title>", Page.Html)
    Assert.Equal("Security - Sign In", Page.Text("DialogTitleLabel"))
    Assert.Equal("/images/logos/dialog_logo.png", Browser.Attribute(Page.Element("Logo"), "src"))
    Assert.Contains(".LoginDialogTitleBaseColor { background-color: #3a6ea5; }", Page.Html)
    Assert.Contains("url('/images/logos/background.jpg')", Page.Html)
    Assert.Equal("2", Page.Value("YubiType"))
    Assert.Equal("7", Page.Value("YubiHOTPUserCounter"))
    Assert.Equal("8", Page.Value("YubiHOTPOTPDigits"))
    Assert.True(Page.Enabled("YubiHOTPUserCounter"))
    Assert.False(Page.Enabled("YubiTOTPTimeStep"))
    Assert.False(Page.Enabled("GenerateYubiKeyOTPSecretButton"))
  End Sub

  <Fact>
  Public Sub SwitchingTypeEnablesItsFields()
    Dim Page As New Browser
    Page.Post("__EVENTTARGET", "YubiType", "YubiType", "1", "YubiTOTPTimeStep", "60")
    ' The posted step of 60 does not survive the type change: the page shows 30 afterwards.
    Assert.Equal("30", Page.Value("YubiTOTPTimeStep"))
    Assert.True(Page.Enabled("YubiTOTPClockDrift"))
    Assert.True(Page.Enabled("GenerateYubiKeyOTPSecretButton"))
    Assert.False(Page.Enabled("YubiHOTPUserCounter"))

    Page.Post("GenerateYubiKeyOTPSecretButton", "Generate")
    Page.Post("__EVENTTARGET", "YubiType", "YubiType", "2")
    Assert.True(Page.Enabled("YubiHOTPOTPDigits"))
    Assert.False(Page.Enabled("YubiTOTPClockDrift"))
    ' Once the type moves away from 1, the generated QR code is no longer drawn.
    Assert.DoesNotContain("<svg", Page.Html)
  End Sub

  <Fact>
  Public Sub GenerateShowsBase32SecretAndItsQRCode()
    Dim Page As Browser = TotpBrowser()
    Dim Secret As String = Page.Value("YubiSecretKey")
    ' 32 Base32 letters carry 160 bits, which is a 20-byte secret. A second sign-in must produce a
    ' different secret.
    Assert.Matches("^[A-Z2-7]{32}$", Secret)
    Assert.NotEqual(Secret, TotpBrowser().Value("YubiSecretKey"))

    Dim Expected As String = "otpauth://totp/Passwordstate-jsmith?secret=" & Secret & "&period=30"
    ' Rebuilds the expected SVG with QRCoder at level M, version 6 and dot size 5, and requires it
    ' verbatim in the page. This pins the markup's QR settings and the otpauth text to these
    ' values.
    Using Generator As New QRCoder.QRCodeGenerator, Data As QRCoder.QRCodeData = Generator.CreateQrCode(Expected, QRCoder.QRCodeGenerator.ECCLevel.M, False, False, QRCoder.QRCodeGenerator.EciMode.Default, 6), Code As New QRCoder.SvgQRCode(Data)
      Assert.Contains(Code.GetGraphic(5), Page.Html)
    End Using
  End Sub

  <Fact>
  Public Sub TotpLoginStoresSettingsAndSignsIn()
    Dim Page As Browser = TotpBrowser()
    Dim Secret As String = Page.Value("YubiSecretKey")
    ' Only the target and the code are overridden, so the secret reaches the server from the form
    ' field the page rendered.
    Page.Post("__EVENTTARGET", "LoginButton", "YubiKeyPassword", TotpCode(Secret))
    Assert.Equal("/", Page.Url.AbsolutePath)
    Assert.Contains("Signed in as John Smith", Page.Text("SignInPanel"))
    Assert.Equal(Secret, Query("SELECT YubiSecretKey FROM Users WHERE UserID = 'jsmith'"))
    Assert.Equal(1L, Query("SELECT YubiType FROM Users WHERE UserID = 'jsmith'"))
    Assert.NotNull(Query("SELECT LastLoginDate FROM Users WHERE UserID = 'jsmith'"))
  End Sub

  <Fact>
  Public Sub TotpLoginAcceptsDriftWithinTheWindowOnly()
    Dim Page As Browser = TotpBrowser()
    Dim Secret As String = Page.Value("YubiSecretKey")
    ' A code 480 seconds ahead, 16 steps, is refused. A code 375 seconds ahead, 12 or 13 steps
    ' depending on the moment, is accepted, and the test expects a stored drift of 5 for it.
    Page.Post("__EVENTTARGET", "LoginButton", "YubiKeyPassword", TotpCode(Secret, 480), "YubiSecretKey", Secret)
    Assert.Equal("Login failed - YubiKey Password is incorrect.", Page.Text("StatusLabel"))
    Page.Post("__EVENTTARGET", "LoginButton", "YubiKeyPassword", TotpCode(Secret, 375), "YubiSecretKey", Secret)
    Assert.Equal("/", Page.Url.AbsolutePath)
    Assert.Equal(5L, Query("SELECT YubiTOTPClockDrift FROM Users WHERE UserID = 'jsmith'"))
  End Sub

  <Fact>
  Public Sub HotpLoginWithHexSecretStoresBase32AndTheCounterPastTheMatchedCode()
    ' A second user with a domain-style ID signs in from a query string, which the page keeps when
    ' it returns to default.aspx.
    Dim Page As New Browser("corp\mjones", "?item=5")
    Page.Post("__EVENTTARGET", "YubiType", "YubiType", "2")
    ' The stored counter is 0, so accepting the code for counter 3 shows a look-ahead at work. The
    ' stored counter then becomes 4, one past the match, so the same code is refused at the next
    ' sign-in.
    Page.Post("__EVENTTARGET", "LoginButton", "YubiSecretKey", HotpHexSecret, "YubiKeyPassword", HotpCode(3))
    Assert.Equal("/default.aspx?item=5", Page.Url.PathAndQuery)
    Assert.Contains("Signed in as Mary Jones", Page.Text("SignInPanel"))
    Assert.Equal(HotpBase32Secret, Query("SELECT YubiSecretKey FROM Users WHERE UserID = 'corp\mjones'"))
    Assert.Equal(4L, Query("SELECT YubiHOTPUserCounter FROM Users WHERE UserID = 'corp\mjones'"))

    Dim Again As New Browser("corp\mjones")
    Again.Post("__EVENTTARGET", "LoginButton", "YubiSecretKey", HotpBase32Secret, "YubiKeyPassword", HotpCode(3))
    Assert.Equal("Login failed - YubiKey Password is incorrect.", Again.Text("StatusLabel"))
  End Sub

  <Fact>
  Public Sub HotpLoginRejectsCodesBeyondTheLookAheadWindow()
    Dim Page As New Browser
    Page.Post("__EVENTTARGET", "YubiType", "YubiType", "2")
    ' From a stored counter of 0, the configured look-ahead reaches 3, as the test above shows,
    ' but it does not reach 11.
    Page.Post("__EVENTTARGET", "LoginButton", "YubiSecretKey", HotpBase32Secret, "YubiKeyPassword", HotpCode(11))
    Assert.Equal("Login failed - YubiKey Password is incorrect.", Page.Text("StatusLabel"))
  End Sub

  <Fact>
  Public Sub FailedLoginIsAuditedShownInRedAndResetAfterSixAsyncTicks()
    Dim Page As Browser = TotpBrowser()
    Dim Audited As Long = Query("SELECT COUNT(*) FROM Auditing WHERE UserID = 'jsmith'")
    Page.Post("__EVENTTARGET", "LoginButton", "YubiKeyPassword", "000000")
    Assert.Equal(Audited + 1, Query("SELECT COUNT(*) FROM Auditing WHERE UserID = 'jsmith' AND Activity = 'YubiKey Authentication' AND IPAddress = '127.0.0.1'"))
    Assert.Contains("color:Red", Page.Element("StatusLabel"))
    Assert.Contains("Timer1", Page.Html)
    Dim Updated As Dictionary(Of String, String) = Nothing
    ' Each pass checks the answer from the previous tick. Ticks 1 to 5 still show the failure, and
    ' only the sixth answer shows the waiting status. Every answer updates StatusLabelPanel alone.
    For Tick As Integer = 1 To 6
      If Tick > 1 Then Assert.Contains(">Login failed - YubiKey Password is incorrect.<", Updated("StatusLabelPanel"))
      Updated = Page.AsyncPost("Timer1")
      Assert.Equal({"StatusLabelPanel"}, Updated.Keys)
    Next
    Assert.Contains(">Status: Awaiting Login<", Updated("StatusLabelPanel"))
  End Sub

  <Fact>
  Public Sub InputChecksAlert()
    Dim Page As Browser = TotpBrowser()
    Page.Post("__EVENTTARGET", "LoginButton", "YubiKeyPassword", "")
    Assert.Contains("alert(""Please enter your Yubikey Secret Key and Password before proceeding."");", Page.Html)
    Page.Post("__EVENTTARGET", "LoginButton", "YubiSecretKey", HotpHexSecret, "YubiKeyPassword", "123456")
    Assert.Contains("alert(""Your YubiKey TOTP Secret Key appears to be specified in hexidecimal notation, whereas it must be specified as a Base32 string. Please check this on the \u0027Authentication Options\u0027 tab before proceeding."");", Page.Html)
  End Sub

  <Fact>
  Public Sub MaintenanceModeHidesThePage()
    Query("UPDATE SystemSettings SET MaintenanceMode = 1")
    Dim Page As New Browser
    ' The response is a 503 whose whole body is the maintenance text. The constructor sets
    ' MaintenanceMode back to 0 before the next test.
    Assert.Equal(HttpStatusCode.ServiceUnavailable, Page.StatusCode)
    Assert.Equal("This site is down for maintenance. Please try again later.", Page.Html)
  End Sub
End Class
