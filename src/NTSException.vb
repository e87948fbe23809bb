''' <summary>An error whose message is meant for the user.</summary>
Public Class NTSException
  Inherits Exception

  Public Sub New(ByVal strMessage As String)
    MyBase.New(strMessage)
  End Sub
End Class
