Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Passwordstate
Imports Telerik.Web.UI

Partial Class logins_createyubikeysecretkey
  Inherits System.Web.UI.Page
  Public Property Counter As Integer
    Get
      Return CInt(ViewState("Counter"))
    End Get
    Set(value As Integer)
      ViewState("Counter") = value
    End Set
  End Property

  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    If Page.IsPostBack = False Then

      Dim css As String = Environment.NewLine & Common.ReturnCSSStyling()

      If Session("BackgroundFileName") IsNot Nothing AndAlso Session("BackgroundFileName") <> "" Then
        Dim BackgroundImageCSS As String = "<style type=""text/css"">body { background: url('/images/logos/" & Session("BackgroundFileName") & "') no-repeat center center fixed; -webkit-background-size: cover; -moz-background-size: cover; -o-background-size: cover; background-size: cover; }</style>"
        css &= BackgroundImageCSS
      End If

      litHead.Text = css

      CheckMaintenanceModeStatus(False)

      Page.Title = HttpUtility.HtmlEncode(Session("PageTitle"))
      DialogTitleLabel.Text = HttpUtility.HtmlEncode(Session("DialogTitle"))

      If Session("DialogLogoFileName").ToString <> "" Then
        Logo.Attributes("src") = "/images/logos/" & Session("DialogLogoFileName").ToString
      End If

      QueryOTPSettings()

    End If
  End Sub

  Public Sub QueryOTPSettings()
    QueryUsersYubikeySettings(CStr(Session("UserID")))
    YubiType.SelectedValue = Session("YubiType")
    YubiTOTPTimeStep.Text = Session("YubiTOTPTimeStep")
    YubiTOTPClockDrift.Text = Session("YubiTOTPClockDrift")
    YubiHOTPUserCounter.Text = Session("YubiHOTPUserCounter")
    YubiHOTPOTPDigits.Text = Session("YubiHOTPOTPDigits")

    YubiKeyOTPBarcode.Visible = False

    If YubiType.SelectedValue = "0" Then
      YubiTOTPTimeStep.Enabled = False
      YubiTOTPClockDrift.Enabled = False
      YubiHOTPUserCounter.Enabled = False
      YubiHOTPOTPDigits.Enabled = False
      GenerateYubiKeyOTPSecretButton.Enabled = False
    End If

    If YubiType.SelectedValue = "1" Then
      YubiTOTPTimeStep.Enabled = True
      YubiTOTPClockDrift.Enabled = True
      YubiHOTPUserCounter.Enabled = False
      YubiHOTPOTPDigits.Enabled = False
      GenerateYubiKeyOTPSecretButton.Enabled = True
    End If

    If YubiType.SelectedValue = "2" Then
      YubiTOTPTimeStep.Enabled = False
      YubiTOTPClockDrift.Enabled = False
      YubiHOTPUserCounter.Enabled = True
      YubiHOTPOTPDigits.Enabled = True
      GenerateYubiKeyOTPSecretButton.Enabled = False
    End If

    If YubiType.SelectedValue = "1" Then YubiTOTPTimeStep.Text = "30" ' Override what's in the database just in case the user doesnt reset back to 30, as it'll fail otherwise during authentication
  End Sub

  Protected Sub LoginButton_Click(sender As Object, e As EventArgs) Handles LoginButton.Click
    Dim Proceed As Boolean = True

    If YubiSecretKey.Text = "" Or YubiKeyPassword.Text = "" Then
      RadAjaxManager1.Alert("Please enter your Yubikey Secret Key and Password before proceeding.")
    Else
      If YubiType.SelectedValue = "0" AndAlso IsHex(YubiSecretKey.Text.Replace(" ", "")) Then
        Proceed = False
        RadAjaxManager1.Alert("Your YubiKey TOTP Secret Key appears to be specified in hexidecimal notation. Please instead give the Secret Key focus, and just click the button on your YubiKey.")
      End If

      If YubiType.SelectedValue = "1" AndAlso IsHex(YubiSecretKey.Text.Replace(" ", "")) Then
        Proceed = False
        RadAjaxManager1.Alert("Your YubiKey TOTP Secret Key appears to be specified in hexidecimal notation, whereas it must be specified as a Base32 string. Please check this on the 'Authentication Options' tab before proceeding.")
      End If

      If Proceed Then
        If YubiType.SelectedValue = "0" Then ' Validating a possible Cloud Yubikey
          YubicoOTPAuthentication(Session("YubicoClientID"), Session("YubicoSecretKey"), Session("YubicoAPIUrl"), YubiKeyPassword.Text)
        End If

        If YubiType.SelectedValue = "1" Then ' Validating a TOTP based key
          TOTPAuthentication()
        End If

        If YubiType.SelectedValue = "2" Then ' Validating a HOTP based key
          Dim Secret As String = ""
          If IsHex(YubiSecretKey.Text.Replace(" ", "")) Then
            Secret = HexStringToBase32String(YubiSecretKey.Text.Replace(" ", ""))
          Else
            Secret = YubiSecretKey.Text.Replace(" ", "")
          End If

          YubiSecretKey.Text = Secret       ' Making sure the textbox is converted into a Base32 String if it was previously a Hex String
          HOTPAuthentication()
        End If

        Dim myScript As String = "RepositionDiv();"
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "MyJavaScript", myScript, True)
      End If
    End If
  End Sub

  Private Sub GenerateYubiKeyOTPSecretButton_Click(sender As Object, e As EventArgs) Handles GenerateYubiKeyOTPSecretButton.Click
    YubiSecretKey.TextMode = TextBoxMode.SingleLine
    Dim GeneratedSecret As String = ""
    GeneratedSecret = RandomPassword.Generate(True, False, 32, 32, False, True, True, False, False, False, "", False, "", 1, 8, "P", "D", 0, "0189", False, "")
    YubiSecretKey.Text = GeneratedSecret
    YubiSecretKey.Attributes.Add("value", GeneratedSecret)

    Dim Issuer As String = "Passwordstate-" & Session("UserID")
    Issuer = Issuer.Replace("\", "-") ' Needed, as when the Issue is all one word, the OTP authenticator app for Windows Phone isnt able to handle the backslash in a username (eg domain\user).
    Dim ProvisioningUri As String = ""
    ProvisioningUri = String.Format("otpauth://totp/{0}?secret={1}&period={2}", Issuer, YubiSecretKey.Text, YubiTOTPTimeStep.Text)

    YubiKeyOTPBarcode.Text = ProvisioningUri
    YubiKeyOTPBarcode.QRCodeSettings.ErrorCorrectionLevel = Telerik.Web.UI.Barcode.Modes.ErrorCorrectionLevel.M
    YubiKeyOTPBarcode.QRCodeSettings.Mode = Telerik.Web.UI.Barcode.Modes.CodeMode.Byte
    YubiKeyOTPBarcode.QRCodeSettings.Version = 6
    YubiKeyOTPBarcode.OutputType = BarcodeOutputType.SVG_VML
    YubiKeyOTPBarcode.QRCodeSettings.DotSize = 5

    YubiKeyOTPBarcode.Visible = True
    QRCodeDiv.Visible = True

    Dim myScript As String = "RepositionDiv();"
    ScriptManager.RegisterStartupScript(Me, Me.GetType(), "MyJavaScript", myScript, True)
  End Sub

  Private Sub YubiType_SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs) Handles YubiType.SelectedIndexChanged
    If YubiType.SelectedValue = "0" Then
      YubiTOTPTimeStep.Enabled = False
      YubiTOTPClockDrift.Enabled = False
      YubiHOTPUserCounter.Enabled = False
      YubiHOTPOTPDigits.Enabled = False
      GenerateYubiKeyOTPSecretButton.Enabled = False
      YubiKeyOTPBarcode.Visible = False
      QRCodeDiv.Visible = False
    End If

    If YubiType.SelectedValue = "1" Then
      YubiTOTPTimeStep.Enabled = True
      YubiTOTPClockDrift.Enabled = True
      YubiHOTPUserCounter.Enabled = False
      YubiHOTPOTPDigits.Enabled = False
      GenerateYubiKeyOTPSecretButton.Enabled = True

      If YubiSecretKey.Text <> "" Then
        YubiKeyOTPBarcode.Visible = True
        QRCodeDiv.Visible = True
      End If
    End If

    If YubiType.SelectedValue = "2" Then
      YubiTOTPTimeStep.Enabled = False
      YubiTOTPClockDrift.Enabled = False
      YubiHOTPUserCounter.Enabled = True
      YubiHOTPOTPDigits.Enabled = True
      GenerateYubiKeyOTPSecretButton.Enabled = False
      YubiKeyOTPBarcode.Visible = False
      QRCodeDiv.Visible = False
    End If

    If YubiType.SelectedValue = "1" Then YubiTOTPTimeStep.Text = "30" ' Override what's in the database just in case the user doesnt reset back to 30, as it'll fail otherwise during authentication
  End Sub

  Function GetActualYubiKeySecret() As String
    ' YubiKey Secrets can be specified as several different types, so we need to check what's in the database and return it as a Base32 string, always
    Dim ActualSecret As String = ""
    If YubiSecretKey.Text <> "" Then

      If YubiType.SelectedValue = "0" Then ' Yubicos cloud based solution
        If YubiSecretKey.Text.Length > 12 Then
          ActualSecret = Left(YubiSecretKey.Text, 12)
        Else
          ActualSecret = YubiSecretKey.Text
        End If
      End If

      If YubiType.SelectedValue = "1" Then ' TOPT keys
        ActualSecret = YubiSecretKey.Text
      End If

      If YubiType.SelectedValue = "2" Then ' Either HOTP or OATH-HOTP keys
        If IsHex(YubiSecretKey.Text.Replace(" ", "")) Then ' Converting the YubiKey Secret key into Base32, which is the standard used by Google Authenticator to link back to the Yubikey
          ActualSecret = HexStringToBase32String(YubiSecretKey.Text.Replace(" ", ""))
        Else
          ActualSecret = YubiSecretKey.Text.Replace(" ", "")
        End If
      End If

    End If

    Return ActualSecret
  End Function

  '*** Yubico YubiKey OTP Specific Code ***
  Sub TOTPAuthentication()
    Dim ErrorMessage As String = ""

    Dim Authenticated As Boolean = False
    Dim ActualYubiKeySecret As String

    Dim ClockDriftWindow As Integer = Session("TOTPMaxClockDrift") ' How many mins back and forth to allow.

    Dim ClockDrift As Integer = Session("YubiTOTPClockDrift")
    Dim TimeStep As Integer = YubiTOTPTimeStep.Text

    For i As Integer = 0 + ClockDrift To ClockDriftWindow + ClockDrift ' My testing against Microsoft Azure DC's suggest that the TOTP server was invaribly on the faster side. This should allow for that amount of drift.
      Dim TOTPAuthenticated As Boolean = TOTPPasswordValid(TimeStep, i * 60)

      If TOTPAuthenticated Then
        If i = ClockDrift Or i = ClockDrift + 1 Then
          'No need to update arger settings - not worth a database visit
        Else
          UpdateUsersYubikeyTOTPClockDrift(Session("UserID"), i.ToString)
        End If
        Authenticated = True
        Exit For
      End If
    Next

    If Authenticated Then
      Session("Authenticated") = True
      Session("LoginFailureCount") = 0

      ActualYubiKeySecret = ""
      ActualYubiKeySecret = GetActualYubiKeySecret()
      UpdateUsersYubiKeyOTPSettings(Session("UserID"), YubiType.SelectedValue, YubiTOTPTimeStep.Text, YubiHOTPUserCounter.Text, YubiHOTPOTPDigits.Text, ActualYubiKeySecret)
      QueryADAuthenticationDetails(Session("UserID"), True, True)
      QuerySystemSettings()
      UpdateLastLoginDate(Session("UserID"))
      If Request.QueryString.ToString = "" Then
        Response.Redirect("/")
      Else
        Response.Redirect("/default.aspx?" & Request.QueryString.ToString)
      End If
    Else
      SendFailedLoginAttemptAlert(Session("UserID"), "YubiKey Authentication")
      ErrorMessage = "Login failed - YubiKey Password is incorrect."

      Session("Authenticated") = ""
      Session("HomePage_Records") = Nothing
      Counter = 0
      StatusLabel.ForeColor = Color.Red
      Timer1.Enabled = True
    End If
    StatusLabel.Text = HttpUtility.HtmlEncode(ErrorMessage)
  End Sub

  Sub YubicoOTPAuthentication(ClientID As String, APIKey As String, YubicoAPIUrl As String, MyYubiKeyPassword As String)
    Dim ErrorMessage As String = ""
    Dim Authenticated As Boolean = False
    Dim ActualYubiKeySecret As String

    Dim YubiStatus As String = ""
    Dim YubiMessage As String = ""

    Dim BeginValidation As Boolean = False

    ActualYubiKeySecret = ""
    ActualYubiKeySecret = GetActualYubiKeySecret()

    If Left(MyYubiKeyPassword, 12) = ActualYubiKeySecret Then ' Check that the OTP matches the stored OTP for the user
      BeginValidation = True
    Else
      YubiStatus = ("First 12 characters of OTP does not match what's stored for the user.")
    End If

    If BeginValidation Then ' The first 12 characters of the YubiKeys OTP matches what's stored for the UserID

      ' Lets make sure TLS 1.2 is used - http://stackoverflow.com/questions/28286086/could-not-create-ssl-tls-secure-channel
      Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

      ' See the following link for implementation of the Yubico HTTP API in C#
      ' https://upgrade.yubico.com/getapikey/
      ' http://www.yubico.com/develop/software/yubikeys-with-ad-self-service-portals/

      ' Alternate .NET libraries available:
      ' https://developers.yubico.com/yubico-net-client/  - requires a Client ID / Secret, which we as a third party, can't obtain from Yubico without signing a special agreement, no biggie, as this invotes using a Client ID and Secret anyway, which we are trying to avoid

      ' this function would be used when the user enters their password into the web page where they would also normally enter their AD password

      Dim APIUrl As String
      Dim Nonce As String = GenerateNonce()

      Dim APIKeyInBytes() As Byte = Convert.FromBase64String(APIKey)
      Dim params As String = "id=" & ClientID & "&nonce=" & Nonce & "&otp=" & MyYubiKeyPassword
      Dim hParam As String = Uri.EscapeDataString(DoSignature(params, APIKeyInBytes))

      APIUrl = YubicoAPIUrl & "?" & params & "&h=" & hParam

      Using client As New HttpClient
        Using response As HttpResponseMessage = client.GetAsync(APIUrl).Result
          If response.StatusCode = Net.HttpStatusCode.OK Then

            Dim ReturnedMessage As String = ""
            ReturnedMessage = response.Content.ReadAsStringAsync().Result

            Dim ResponseValues As Dictionary(Of String, String) = ParseYubicoResponse(ReturnedMessage)
            Dim ResponseVerified As Boolean = YubicoResponseVerified(ResponseValues, APIKeyInBytes, Nonce, MyYubiKeyPassword)
            Dim ResponseStatus As String = ""
            ResponseValues.TryGetValue("status", ResponseStatus)

            Select Case True
              Case ResponseVerified AndAlso String.Equals(ResponseStatus, "OK", StringComparison.OrdinalIgnoreCase)
                Authenticated = True
              Case ReturnedMessage.ToLower.Contains("status=bad_signature")
                Authenticated = False
                YubiStatus = ("Login failed - Error = The HMAC signature verification failed.")
                Dim IPAddress As String = GetIPAddress()
                AddDebugInfoData("General Error", "Failed YubiKey Authentication attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'. Error = " & YubiStatus, "Error")
              Case Else
                Authenticated = False
                YubiStatus = ("Login failed - Error = " & ReturnedMessage)
                Dim IPAddress As String = GetIPAddress()
                AddDebugInfoData("General Error", "Failed YubiKey Authentication attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'. Error = " & YubiStatus, "Error")

            End Select

          Else
            Authenticated = False
            YubiStatus = ("YubiKey Password is incorrect.")
          End If
        End Using
      End Using
    End If

    If Authenticated Then
      Session("Authenticated") = True
      Session("LoginFailureCount") = 0

      UpdateUsersYubiKeyOTPSettings(Session("UserID"), YubiType.SelectedValue, YubiTOTPTimeStep.Text, YubiHOTPUserCounter.Text, YubiHOTPOTPDigits.Text, ActualYubiKeySecret)
      QueryADAuthenticationDetails(Session("UserID"), True, True)
      QuerySystemSettings()
      UpdateLastLoginDate(Session("UserID"))
      If Request.QueryString.ToString = "" Then
        Page.Response.Redirect("/")
      Else
        Page.Response.Redirect("/default.aspx?" & Request.QueryString.ToString)
      End If
    Else
      SendFailedLoginAttemptAlert(Session("UserID"), "YubiKey Authentication")
      ErrorMessage = YubiStatus

      Session("Authenticated") = ""
      Session("HomePage_Records") = Nothing
      Counter = 0
      StatusLabel.ForeColor = Color.Red
      Timer1.Enabled = True
    End If
    StatusLabel.Text = HttpUtility.HtmlEncode(ErrorMessage)
  End Sub

  Private Shared Function DoSignature(message As String, key As Byte()) As String
    Using hmac As New HMACSHA1(key)
      Dim signature = hmac.ComputeHash(System.Text.Encoding.ASCII.GetBytes(message))
      Return Convert.ToBase64String(signature)
    End Using
  End Function

  Private Shared Function ParseYubicoResponse(message As String) As Dictionary(Of String, String)
    Dim values As New Dictionary(Of String, String)(StringComparer.Ordinal)
    For Each line As String In message.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
      Dim index As Integer = line.IndexOf("="c)
      If index > 0 Then values(line.Substring(0, index)) = line.Substring(index + 1)
    Next
    Return values
  End Function

  Private Shared Function YubicoResponseVerified(values As Dictionary(Of String, String), key As Byte(), nonce As String, otp As String) As Boolean
    Dim receivedSignature As String = Nothing
    If Not values.TryGetValue("h", receivedSignature) Then Return False

    Dim signedText As String = String.Join("&", values.Keys.Where(Function(k) k <> "h").OrderBy(Function(k) k, StringComparer.Ordinal).Select(Function(k) k & "=" & values(k)))
    Dim expected() As Byte = Convert.FromBase64String(DoSignature(signedText, key))
    Dim received() As Byte
    Try
      received = Convert.FromBase64String(receivedSignature)
    Catch ex As FormatException
      Return False
    End Try

    If received.Length <> expected.Length Then Return False
    Dim difference As Integer = 0
    For i As Integer = 0 To expected.Length - 1
      difference = difference Or (CInt(expected(i)) Xor CInt(received(i)))
    Next
    If difference <> 0 Then Return False

    Dim returnedNonce As String = Nothing
    Dim returnedOtp As String = Nothing
    If Not values.TryGetValue("nonce", returnedNonce) OrElse Not String.Equals(returnedNonce, nonce, StringComparison.Ordinal) Then Return False
    If Not values.TryGetValue("otp", returnedOtp) OrElse Not String.Equals(returnedOtp, otp, StringComparison.Ordinal) Then Return False

    Return True
  End Function

  Private Shared Function GenerateNonce() As String
    Using rng = RandomNumberGenerator.Create()
      Dim bytes As Byte() = New Byte(16) {}
      rng.GetBytes(bytes)
      Return BitConverter.ToString(bytes).Replace("-", "").ToLower()
    End Using
  End Function

  '*** TOPT Code generation and Validation Function ***
  Function TOTPPasswordValid(TimeStep As Integer, ClockDrift As Integer) As Boolean
    Dim YubiKeySecret As String = YubiSecretKey.Text ' This can be any truly random value, generally represented in Base32 to be compatible with Authentication Apps like Google Authenticator
    Dim UserSubmittedPassword As String = YubiKeyPassword.Text

    Dim Authenticated As Boolean = False

    Dim TimeStepSpan As TimeSpan

    Dim Key As New OathNet.Key(YubiKeySecret)
    Dim DigitCount As Integer = 6
    Dim Generator As New OathNet.TimeBasedOtpGenerator(Key, DigitCount)

    Dim SecondsGrace As Integer = 60

    Dim CurrentDateTime As DateTime = GetCurrentDateTime().ToUniversalTime().AddSeconds(ClockDrift)
    TimeStepSpan = TimeSpan.FromSeconds(TimeStep)

    For i As Integer = -SecondsGrace To SecondsGrace Step 15
      Authenticated = Generator.ValidateOtp(UserSubmittedPassword, CurrentDateTime.AddSeconds(i), TimeStepSpan, TimeStep)
      If Authenticated Then Exit For
    Next

    Return Authenticated
  End Function

  '*** HOTP Code generation and Validation Function ***
  Sub HOTPAuthentication()
    Dim ErrorMessage As String = ""
    Dim Authenticated As Boolean = False

    Dim Secret As String = YubiSecretKey.Text ' This can be any truly random value, generally represented in Base32 to be compatible with Authentication Apps like Google Authenticator
    Dim UserSubmittedPassword As String = YubiKeyPassword.Text

    Dim PasswordMatched As Boolean = False

    Dim GeneratedPassword As String = ""

    Dim Key As New OathNet.Key(Secret)

    Dim DigitCount As Integer = CInt(YubiHOTPOTPDigits.Text)

    Dim HOTPLookAheadWindowSize As Integer = Session("HOTPLookAheadWindowSize")
    Dim HOTPCounter As Integer = CInt(YubiHOTPUserCounter.Text)

    Dim i As Integer = 0
    For i = 0 + HOTPCounter To HOTPLookAheadWindowSize + HOTPCounter
      If PasswordMatched = False Then
        Dim Generator As New OathNet.CounterBasedOtpGenerator(Key, DigitCount)
        GeneratedPassword = Generator.GenerateOtp(i)

        If UserSubmittedPassword = GeneratedPassword Then
          Authenticated = True
          PasswordMatched = True
          Exit For ' Exit the For Loop
        End If
      End If
    Next

    If Authenticated Then
      Session("Authenticated") = True
      Session("LoginFailureCount") = 0

      Dim ActualSecret As String = ""
      ActualSecret = GetActualYubiKeySecret()
      UpdateUsersYubiKeyOTPSettings(Session("UserID"), YubiType.SelectedValue, YubiTOTPTimeStep.Text, YubiHOTPUserCounter.Text, YubiHOTPOTPDigits.Text, ActualSecret)
      UpdateUsersYubikeyHOTPCounter(Session("UserID"), (i + 1).ToString) ' Need to update the HOTP counter past the last successful one, just in case the user is using a HOTP key as part of their Windows/Domain Account. We dont want to compromise that account!
      QueryADAuthenticationDetails(Session("UserID"), True, True)
      QuerySystemSettings()
      UpdateLastLoginDate(Session("UserID"))
      If Request.QueryString.ToString = "" Then
        Response.Redirect("/")
      Else
        Response.Redirect("/default.aspx?" & Request.QueryString.ToString)
      End If
    Else
      SendFailedLoginAttemptAlert(Session("UserID"), "YubiKey Authentication")
      ErrorMessage = "Login failed - YubiKey Password is incorrect."

      Session("Authenticated") = ""
      Session("HomePage_Records") = Nothing
      Counter = 0
      StatusLabel.ForeColor = Color.Red
      Timer1.Enabled = True
    End If
    StatusLabel.Text = HttpUtility.HtmlEncode(ErrorMessage)
  End Sub

  Protected Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
    Counter += 1
    If Counter = 6 Then
      StatusLabel.Text = "Status: Awaiting Login"
      StatusLabel.ForeColor = Color.FromArgb(119, 119, 119)
    End If
  End Sub

End Class
