Namespace Passwordstate
  Public Class RandomPassword

    ' A random password of MinLength to MaxLength characters from the chosen character sets, less ExcludedCharacters
    Public Shared Function Generate(UseCharacters As Boolean, UseWords As Boolean, MinLength As Integer, MaxLength As Integer, LowerCase As Boolean, UpperCase As Boolean, Numbers As Boolean, SpecialCharacters As Boolean, Brackets As Boolean, Spaces As Boolean, OtherCharacters As String, UsePattern As Boolean, Pattern As String, MinWords As Integer, MaxWords As Integer, WordCase As String, WordSeparator As String, WordDigits As Integer, ExcludedCharacters As String, UsePolicy As Boolean, PolicyName As String) As String
      ' The pool holds the 26 capital letters when UpperCase is set and the ten digits when
      ' Numbers is set, less every excluded character. If the pool ends up empty, RandomNumber
      ' gets a Count of 0 and its Mod throws.
      Dim Characters As String = ""
      If UpperCase Then Characters &= "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
      If Numbers Then Characters &= "0123456789"
      For Each Excluded As Char In ExcludedCharacters
        Characters = Characters.Replace(Excluded, "")
      Next

      Dim Password As String = ""
      Using Generator As RandomNumberGenerator = RandomNumberGenerator.Create()
        ' The length is MinLength plus 0 to MaxLength - MinLength inclusive. For example, 8 and 12
        ' give RandomNumber(Generator, 5), hence a length from 8 to 12. MaxLength must not be
        ' below MinLength.
        Dim Length As Integer = MinLength + RandomNumber(Generator, MaxLength - MinLength + 1)
        For i As Integer = 1 To Length
          Password &= Characters(RandomNumber(Generator, Characters.Length))
        Next
      End Using
      Return Password
    End Function

    Private Shared Function RandomNumber(Generator As RandomNumberGenerator, Count As Integer) As Integer
      Dim Bytes(3) As Byte
      Generator.GetBytes(Bytes)
      ' Reads four random bytes as an unsigned 32-bit number, then reduces it to the range 0 to
      ' Count - 1.
      Return (BitConverter.ToUInt32(Bytes, 0) Mod CUInt(Count))
    End Function

  End Class
End Namespace
