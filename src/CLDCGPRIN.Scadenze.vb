Option Strict Off
Option Explicit On

Partial Public Class CLDCGPRIN

#Region " Open items "

  ''' <summary>Adds to dsShared (SCADEN) the open items of partita nAnnpar/strAlfpar/nNumpar of account lConto.</summary>
  Public Overridable Function AggiungiScad(ByVal strDitta As String, ByRef dsShared As DataSet, ByVal lConto As Integer, _
                                           ByVal nAnnpar As Integer, ByVal strAlfpar As String, ByVal nNumpar As Integer, _
                                           ByVal strPnint As String) As Boolean
    Throw New NotImplementedException("open items")
  End Function

  ''' <summary>Fills dsOut with the open items (SCADEN) matching account and the "§"-separated criteria in strWhere (also SCADEN_TMP for bank receipts).</summary>
  Public Overridable Function Apri_Carica_Scaden(ByRef dsOut As DataSet, ByVal strDitta As String, ByVal strDatreg As String, _
                                                 ByVal lNumreg As Integer, ByVal bSoloAperte As Boolean, ByVal lConto As Integer, _
                                                 ByVal strPnint As String, ByVal strWhere As String, _
                                                 Optional ByVal bDaDistRIBA As Boolean = False) As Boolean
    Throw New NotImplementedException("open items")
  End Function

  ''' <summary>Returns the debit-minus-credit balance of a partita, excluding the current registration.</summary>
  Public Overridable Function CalcolaSaldoPrinotNoCurrentReg(ByVal strDitta As String, ByVal lConto As Integer, ByVal nAnnpar As Integer, _
                                                             ByVal strAlfpar As String, ByVal lNumpar As Integer, ByVal strDatreg As String, _
                                                             ByVal lNumreg As Integer, ByVal strPnint As String) As Decimal
    Throw New NotImplementedException("open items")
  End Function

  ''' <summary>Fills dttOut with the open advance payments / credit notes (sc_* rows) of account lConto on side strDarave.</summary>
  Public Overridable Function CheckAccontiNoteAccred(ByVal strDitta As String, ByVal lConto As Integer, ByVal strDarave As String, _
                                                     ByVal strPnint As String, ByRef dttOut As DataTable) As Boolean
    Throw New NotImplementedException("open items")
  End Function

  ''' <summary>Marks in column xx_ivadiff of dttScaden the open items that belong to deferred-VAT invoices.</summary>
  Public Overridable Function CheckScadenInIvadiff(ByVal strDitta As String, ByRef dttScaden As DataTable) As Boolean
    Throw New NotImplementedException("open items")
  End Function

  ''' <summary>Marks in column xx_ritenut of dttScaden the open items that carry a withholding tax.</summary>
  Public Overridable Function CheckScadenInRitenut(ByVal strDitta As String, ByRef dttScaden As DataTable) As Boolean
    Throw New NotImplementedException("open items")
  End Function

  ''' <summary>Returns the customer ("C") or supplier ("F") account whose PVR/postal codes match (0 if none).</summary>
  Public Overridable Function GetCliFornPVR(ByVal strDitta As String, ByVal strTipo As String, ByVal strNNPVR As String, _
                                            ByVal strNRPVR As String) As Integer
    Throw New NotImplementedException("open items")
  End Function

  ''' <summary>Returns the payment code used for advance payments.</summary>
  Public Overridable Function GetCodpagAcconti() As Integer
    Throw New NotImplementedException("open items")
  End Function

  ''' <summary>Returns the highest instalment number (sc_numrata) of the partita.</summary>
  Public Overridable Function GetMaxRataScaden(ByVal strDitta As String, ByVal lConto As Integer, ByVal nAnnpar As Integer, _
                                               ByVal strAlfpar As String, ByVal lNumpar As Integer) As Integer
    Throw New NotImplementedException("open items")
  End Function

  ''' <summary>Fills dttOut with the open items created by the registration, with their settlement state.</summary>
  Public Overridable Function GetScadenOpen(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                            ByVal strPnint As String, ByRef dttOut As DataTable) As Boolean
    Throw New NotImplementedException("open items")
  End Function

  ''' <summary>Returns the currency code whose description is strDescr (e.g. "EUR", "CHF"), with its divide flag and decimals ByRef (0 if not found).</summary>
  Public Overridable Function GetTabvaluFromDescr(ByVal strDescr As String, ByRef strDValu As String, ByRef nNumdec As Integer) As Integer
    Throw New NotImplementedException("open items")
  End Function

  ''' <summary>Fills dttRitenut with the withholding already recorded in the invoice strDatreg/lNumreg.</summary>
  Public Overridable Function RitenutCheckRitenutaRilevataInFattura(ByVal strDitta As String, ByRef dttRitenut As DataTable, _
                                                                    ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean
    Throw New NotImplementedException("open items")
  End Function

  ''' <summary>Fills dttOut with the items of dttScaden already settled by other registrations.</summary>
  Public Overridable Function SaldaScadenzeGetScadenzeSaldate(ByVal strDitta As String, ByVal dttScaden As DataTable, _
                                                              ByRef dttOut As DataTable) As Boolean
    Throw New NotImplementedException("open items")
  End Function

#End Region

End Class
