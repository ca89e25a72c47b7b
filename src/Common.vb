Namespace Passwordstate
  Public Class Common

    Public Shared Function ReturnCSSStyling() As String
      ' Needs at least one SystemSettings row. Both colour values go into the style block
      ' unchanged, so a stored #3a6ea5 becomes background-color: #3a6ea5.
      Dim Settings As DataRow = QueryDatabase("SELECT LoginBaseColor, LoginDialogTitleBaseColor FROM SystemSettings").Rows(0)
      Return "<style type=""text/css"">.LoginBaseColor { background-color: " & Settings("LoginBaseColor") & "; } .LoginDialogTitleBaseColor { background-color: " & Settings("LoginDialogTitleBaseColor") & "; }</style>"
    End Function

  End Class
End Namespace
