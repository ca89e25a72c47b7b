Namespace Passwordstate
  Public Module Functions

    Friend Function QueryDatabase(SQL As String, ParamArray Values() As Object) As DataTable
      Using Connection As New SqliteConnection(WebConfigurationManager.ConnectionStrings("Database").ConnectionString), Command As New SqliteCommand(SQL, Connection)
        For i As Integer = 0 To Values.Length - 1
          Command.Parameters.AddWithValue("@p" & i, Values(i))
        Next
        Connection.Open()
        Dim Table As New DataTable
        ' Load reads every row before End Using closes the connection, so the returned table stays
        ' usable.
        Table.Load(Command.ExecuteReader())
        Return Table
      End Using
    End Function

    ''' <summary>
    ''' Copies each selected column into the session under its column name. With several rows the
    ''' last row wins, and with no rows the session keeps whatever it held.
    ''' </summary>
    Private Sub QueryIntoSession(SQL As String, ParamArray Values() As Object)
      For Each Row As DataRow In QueryDatabase(SQL, Values).Rows
        For Each Column As DataColumn In Row.Table.Columns
          HttpContext.Current.Session(Column.ColumnName) = Row(Column)
        Next
      Next
    End Sub

    Public Sub QuerySystemSettings()
      QueryIntoSession("SELECT PageTitle, DialogTitle, DialogLogoFileName, BackgroundFileName, TOTPMaxClockDrift, HOTPLookAheadWindowSize, YubicoClientID, YubicoSecretKey, YubicoAPIUrl FROM SystemSettings")
    End Sub

    Public Sub QueryUsersYubikeySettings(UserID As String)
      QueryIntoSession("SELECT YubiType, YubiTOTPTimeStep, YubiTOTPClockDrift, YubiHOTPUserCounter, YubiHOTPOTPDigits FROM Users WHERE UserID = @p0", UserID)
    End Sub

    Public Sub QueryADAuthenticationDetails(UserID As String, IsLogin As Boolean, StoreInSession As Boolean)
      QueryIntoSession("SELECT DisplayName FROM Users WHERE UserID = @p0", UserID)
    End Sub

    Public Sub CheckMaintenanceModeStatus(IsAdminPage As Boolean)
      ' Rows(0) needs a SystemSettings row. Response.End stops the page after the 503 text, so the
      ' body holds that text alone.
      If QueryDatabase("SELECT MaintenanceMode FROM SystemSettings").Rows(0)("MaintenanceMode") = 1 Then
        Dim Response As HttpResponse = HttpContext.Current.Response
        Response.StatusCode = 503
        Response.Write("This site is down for maintenance. Please try again later.")
        Response.End()
      End If
    End Sub

    Public Sub UpdateUsersYubiKeyOTPSettings(UserID As String, YubiType As String, YubiTOTPTimeStep As String, YubiHOTPUserCounter As String, YubiHOTPOTPDigits As String, YubiSecretKey As String)
      ' UserID is bound first as @p0, so the SET values run from @p1 to @p5 in argument order.
      QueryDatabase("UPDATE Users SET YubiType = @p1, YubiTOTPTimeStep = @p2, YubiHOTPUserCounter = @p3, YubiHOTPOTPDigits = @p4, YubiSecretKey = @p5 WHERE UserID = @p0", UserID, YubiType, YubiTOTPTimeStep, YubiHOTPUserCounter, YubiHOTPOTPDigits, YubiSecretKey)
    End Sub

    Public Sub UpdateUsersYubikeyTOTPClockDrift(UserID As String, YubiTOTPClockDrift As String)
      QueryDatabase("UPDATE Users SET YubiTOTPClockDrift = @p1 WHERE UserID = @p0", UserID, YubiTOTPClockDrift)
    End Sub

    Public Sub UpdateUsersYubikeyHOTPCounter(UserID As String, YubiHOTPUserCounter As String)
      QueryDatabase("UPDATE Users SET YubiHOTPUserCounter = @p1 WHERE UserID = @p0", UserID, YubiHOTPUserCounter)
    End Sub

    Public Sub UpdateLastLoginDate(UserID As String)
      QueryDatabase("UPDATE Users SET LastLoginDate = @p1 WHERE UserID = @p0", UserID, GetCurrentDateTime())
    End Sub

    Public Sub SendFailedLoginAttemptAlert(UserID As String, Reason As String)
      QueryDatabase("INSERT INTO Auditing (UserID, Activity, IPAddress, DateTime) VALUES (@p0, @p1, @p2, @p3)", UserID, Reason, GetIPAddress(), GetCurrentDateTime())
    End Sub

    Public Sub AddDebugInfoData(Category As String, Message As String, Type As String)
      QueryDatabase("INSERT INTO DebugInfo (Category, Message, Type, DateTime) VALUES (@p0, @p1, @p2, @p3)", Category, Message, Type, GetCurrentDateTime())
    End Sub

    Public Function GetIPAddress() As String
      Return HttpContext.Current.Request.UserHostAddress
    End Function

    Public Function GetCurrentDateTime() As DateTime
      ' Local server time, not UTC.
      Return Now
    End Function

    Public Function IsHex(Text As String) As Boolean
      ' An empty string gives False. Odd lengths still pass, so "ABC" is True, although
      ' HexStringToBase32String then drops its last digit.
      Return Text <> "" AndAlso Text.All(AddressOf Uri.IsHexDigit)
    End Function

    ' The bytes that the hex spells, in RFC 4648 Base32 without padding
    Public Function HexStringToBase32String(Hex As String) As String
      Dim Bits As String = ""
      ' Takes two digits per byte. A trailing odd digit is skipped, and a pair that is not hex
      ' makes Convert.ToByte throw.
      For i As Integer = 0 To Hex.Length - 2 Step 2
        Bits &= Convert.ToString(Convert.ToByte(Hex.Substring(i, 2), 16), 2).PadLeft(8, "0"c)
      Next
      ' Pads the bit string with zeros up to a multiple of 5. For example, "FF" gives 8 bits,
      ' padded to 10 as 1111111100, which the next loop reads as 31 and 28, giving "74".
      Bits = Bits.PadRight((Bits.Length + 4) \ 5 * 5, "0"c)

      Dim Base32 As String = ""
      For i As Integer = 0 To Bits.Length - 5 Step 5
        ' Each 5-bit group picks one letter, so a 20-byte secret of 160 bits gives exactly 32
        ' characters.
        Base32 &= "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"(Convert.ToInt32(Bits.Substring(i, 5), 2))
      Next
      Return Base32
    End Function

  End Module
End Namespace
