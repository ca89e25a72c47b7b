' Stand-in for the OathNet OATH library, which no registry serves: the Key and the two generators that the YubiKey page calls, handing on to Otp.NET (SHA-1).

Public Class Key
  Public ReadOnly Property Binary As Byte()

  Public Sub New(Base32Secret As String)
    Binary = Base32Encoding.ToBytes(Base32Secret)
  End Sub
End Class

Public Class TimeBasedOtpGenerator
  Private ReadOnly Key As Key
  Private ReadOnly Digits As Integer

  Public Sub New(Key As Key, Digits As Integer)
    Me.Key = Key
    Me.Digits = Digits
  End Sub

  ' True when Otp is the code of a time step within Window either side of Time
  Public Function ValidateOtp(Otp As String, Time As DateTime, Window As TimeSpan, TimeStep As Integer) As Boolean
    Dim Steps As Integer = CInt(Window.TotalSeconds) \ TimeStep
    Dim MatchedStep As Long
    Return New Totp(Key.Binary, TimeStep, OtpHashMode.Sha1, Digits).VerifyTotp(Time, Otp, MatchedStep, New VerificationWindow(Steps, Steps))
  End Function
End Class

Public Class CounterBasedOtpGenerator
  Private ReadOnly Key As Key
  Private ReadOnly Digits As Integer

  Public Sub New(Key As Key, Digits As Integer)
    Me.Key = Key
    Me.Digits = Digits
  End Sub

  Public Function GenerateOtp(Counter As Integer) As String
    Return New Hotp(Key.Binary, OtpHashMode.Sha1, Digits).ComputeHOTP(Counter)
  End Function
End Class
