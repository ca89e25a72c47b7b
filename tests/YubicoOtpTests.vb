' Yubico OTP logins through the page, against the validation stand-in that start.sh runs
Public Class YubicoOtpTests
  Private ReadOnly PublicID As String = "vv" & Modhex(10)

  Public Sub New()
    Query("UPDATE Users SET YubiType = 0, YubiSecretKey = ''")
  End Sub

  Private Shared Function Modhex(Length As Integer) As String
    Dim Random As New Random
    Return New String(Enumerable.Range(0, Length).Select(Function(i) "cbdefghijklnrtuv"(Random.Next(16))).ToArray())
  End Function

  Private Function Login(Otp As String) As Browser
    Dim Page As New Browser
    Page.Post("__EVENTTARGET", "LoginButton", "YubiSecretKey", PublicID, "YubiKeyPassword", Otp)
    Return Page
  End Function

  <Fact>
  Public Sub FreshOtpLogsInAndTheSameOtpIsReplayed()
    Dim Otp As String = PublicID & Modhex(32)
    Dim Page As Browser = Login(Otp)
    Assert.Contains("Signed in as John Smith", Page.Text("SignInPanel"))
    Assert.Equal(PublicID, Query("SELECT YubiSecretKey FROM Users WHERE UserID = 'jsmith'"))

    Page = Login(Otp)
    Assert.StartsWith("Login failed - Error = h=", Page.Text("StatusLabel"))
    Assert.Contains("status=REPLAYED_OTP", Page.Text("StatusLabel"))
    Assert.Equal(1L, Query("SELECT COUNT(*) FROM DebugInfo WHERE Message LIKE @p0", "%" & Otp & "%status=REPLAYED_OTP%"))
  End Sub

  <Fact>
  Public Sub OtpOfAnotherKeyIsRefused()
    ' 44 random letters almost surely differ in their first 12 from the public ID posted as
    ' YubiSecretKey.
    Dim Page As Browser = Login(Modhex(44))
    Assert.Equal("First 12 characters of OTP does not match what's stored for the user.", Page.Text("StatusLabel"))
  End Sub

  <Fact>
  Public Sub AnswerSignedWithAnotherKeyFails()
    Dim Key As String = Query("SELECT YubicoSecretKey FROM SystemSettings")
    Dim Debugged As Long = Query("SELECT COUNT(*) FROM DebugInfo WHERE Message LIKE '%The HMAC signature verification failed.'")
    ' With another client key, the page's check of the answer's signature fails. Finally restores
    ' the old key so later tests still verify correctly.
    Query("UPDATE SystemSettings SET YubicoSecretKey = 'AAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAA'")
    Try
      Dim Page As Browser = Login(PublicID & Modhex(32))
      Assert.Equal("Login failed - Error = The HMAC signature verification failed.", Page.Text("StatusLabel"))
      Assert.Equal(Debugged + 1, Query("SELECT COUNT(*) FROM DebugInfo WHERE Message LIKE '%The HMAC signature verification failed.'"))
    Finally
      Query("UPDATE SystemSettings SET YubicoSecretKey = @p0", Key)
    End Try
  End Sub
End Class
