Option Strict Off
Option Explicit On

''' <summary>
''' The application context that the host creates and hands to every entity: the database
''' connection, the user, the global options, the amount formats and the activation key (a
''' stand-in, CLEACTKEY, that grants nothing).
''' </summary>
Public Class CLE__APP

  ''' <summary>The database connection string (a setting of the host).</summary>
  Public strConnectionString As String = ""
  Public InfoError As String = ""
  Public FormatImporti As String = "#,##0.00"
  Public NDecImporti As Integer = 2
  Public ValutaCorrente As String = "EUR"
  Public User As New CLEUSER
  Public oGvar As New CLEGVAR
  Public ActKey As New CLEACTKEY

  Public Sub New(ByVal strConnection As String)
    strConnectionString = strConnection
  End Sub

  ''' <summary>The text for the user, without the | markers that delimit its variable parts.</summary>
  Public Function Tr(ByVal oSender As Object, ByVal lId As Long, ByVal strText As String) As String
    Return strText.Replace("|", "")
  End Function

  Public Class CLEUSER
    Public Nome As String = ""
  End Class

  Public Class CLEGVAR
    ''' <summary>Whether the users' causal blocks (access configuration) are in force.</summary>
    Public bGestAccconf As Boolean = False
  End Class

  ''' <summary>
  ''' STAND-IN for the activation key, which is never made or read here: it grants nothing, its
  ''' expiry date is empty, so CheckExpireDate refuses every save.
  ''' </summary>
  Public Class CLEACTKEY
    Public ReadOnly DataScad As String = ""
    Public ReadOnly Demo As String = ""
  End Class

End Class
