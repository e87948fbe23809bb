''' <summary>
''' What an entity tells its host: strTipo is the kind ("" a message, "MSG_YESNO" a question,
''' "XXXXXXXX:" a request with its value), strMessage the text. The host answers in RetValue.
''' </summary>
Public Class NTSEventArgs
  Inherits EventArgs

  Public strTipo As String = ""
  Public strMessage As String = ""
  Public RetValue As String = ""

  Public Sub New(ByVal strTipoIn As String, ByVal strMessageIn As String)
    strTipo = strTipoIn
    strMessage = strMessageIn
  End Sub
End Class
