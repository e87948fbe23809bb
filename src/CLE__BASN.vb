Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Reflection

''' <summary>
''' Base of every business entity: the application context, the current company, the data layer
''' named by strNomeDal, the events to the host, the custom-class hook and a plain text log.
''' </summary>
Public Class CLE__BASN

  Public oApp As CLE__APP
  Public oScript As INT__SCRIPT
  Public oCleComm As Object
  Public ocldBase As CLD__BASE
  ''' <summary>The data layer: "BD" + name gives the class "CLD" + name of this assembly.</summary>
  Public strNomeDal As String = "BD__BASE"
  Public strTabella As String = ""
  Public strDittaCorrente As String = ""
  ''' <summary>Marker "COLUMN;" left by a ColumnChanging handler for an unchanged value.</summary>
  Public strPrevCelValue As String = ""
  ''' <summary>A customer's own class whose members replace the entity's; none is loaded.</summary>
  Public CustomClass As Object = Nothing

  Protected nDbVersionMajor As Integer = 0
  Protected nDbVersionMinor As Integer = 0
  Protected strLogFile As String = ""

  Public Event RemoteEvent(ByVal sender As Object, ByRef e As NTSEventArgs)

  Public Overridable Sub ThrowRemoteEvent(ByVal e As NTSEventArgs)
    RaiseEvent RemoteEvent(Me, e)
  End Sub

  Public Overridable Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, ByRef oCleLbmenu As Object, ByVal strTabella As String, ByVal bRemoting As Boolean, ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
    Dim nMajor As Integer = 0
    Dim nMinor As Integer = 0
    oApp = App
    oScript = oScriptEngine
    oCleComm = oCleLbmenu
    Me.strTabella = strTabella
    ocldBase = CType(Activator.CreateInstance(Type.GetType("SytaVan.CLD" & strNomeDal.Substring(2), True)), CLD__BASE)
    ocldBase.Init(oApp)
    If nDbVersionMajor <> 0 Then
      ocldBase.GetDbVersion(nMajor, nMinor)
      If nMajor < nDbVersionMajor OrElse (nMajor = nDbVersionMajor AndAlso nMinor < nDbVersionMinor) Then
        Throw New NTSException(oApp.Tr(Me, 0, "Il database è alla versione |" & nMajor & "." & nMinor & _
                                       "|: questo programma richiede almeno la versione |" & nDbVersionMajor & "." & nDbVersionMinor & "|"))
      End If
    End If
    Return True
  End Function

  ''' <summary>The lowest database version that the entity works with.</summary>
  Public Overridable Sub SetDbVersionNeeded(ByVal nMajor As Integer, ByVal nMinor As Integer)
    nDbVersionMajor = nMajor
    nDbVersionMinor = nMinor
  End Sub

  ''' <summary>True when a custom class has run the member in place of the entity: none is loaded.</summary>
  Public Overridable Function CheckInvokeCustomFunction(ByVal oCustom As Object, ByVal oSender As Object, ByVal oMethod As MethodBase, _
                                                        ByRef oParams As Object, ByRef oRet As Object) As Boolean
    Return False
  End Function

  ''' <summary>The modules that the activation key grants the company: none without a key.</summary>
  Public Overridable Function ModuliDittaDitt(ByVal strDitta As String) As Integer
    Return 0
  End Function

  Public Overridable Function ModuliSupDittaDitt(ByVal strDitta As String) As Integer
    Return 0
  End Function

  ''' <summary>Starts a text log in the temporary folder, with its title and the time.</summary>
  Public Overridable Function LogStart(ByVal strNomeFile As String, ByVal strTitolo As String) As Boolean
    strLogFile = Path.Combine(Path.GetTempPath(), strNomeFile)
    File.WriteAllText(strLogFile, strTitolo & " - " & Now.ToString & vbCrLf)
    Return True
  End Function

  Public Overridable Sub LogWrite(ByVal strTesto As String, ByVal bAcapo As Boolean)
    If strLogFile = "" Then Return
    File.AppendAllText(strLogFile, strTesto & If(bAcapo, vbCrLf, ""))
  End Sub

  Public Overridable Sub LogStop()
    strLogFile = ""
  End Sub

End Class
