Option Strict Off
Option Explicit On

Partial Public Class CLDCGPRIN

#Region " Withholding "

  ''' <summary>Adds to dsShared a "SALDI" table with the open balances of the payee's invoices subject to withholding.</summary>
  Public Overridable Function GetSaldiFattureRitenute(ByVal strDitta As String, ByVal lCodperc As Integer, ByVal strSegno As String, _
                                                      ByRef dsShared As DataSet, ByVal dImporto As Decimal, ByVal strDatreg As String, _
                                                      ByVal lNumreg As Integer, ByVal nRiga As Integer, ByVal bCliente As Boolean, _
                                                      ByVal bFattura As Boolean, ByVal bRitRegistrata As Boolean) As Boolean
    Throw New NotImplementedException("withholding")
  End Function

  ''' <summary>Adds to dsShared a "SALDI" table with the open fee notes of payee lCodperc.</summary>
  Public Overridable Function GetSaldiNotule(ByVal strDitta As String, ByVal lCodperc As Integer, ByRef dsShared As DataSet) As Boolean
    Throw New NotImplementedException("withholding")
  End Function

  ''' <summary>Tells whether the invoice of withholding lProgr has been (partly) paid by another registration.</summary>
  Public Overridable Function RitenuteFatturaIsPagata(ByVal strDitta As String, ByVal lProgr As Integer, ByVal strDatreg As String, _
                                                      ByVal lNumreg As Integer) As Boolean
    Throw New NotImplementedException("withholding")
  End Function

  ''' <summary>Returns the payee code of account lConto (0 if none) and fills dttPercip with its pe_7* defaults.</summary>
  Public Overridable Function RitenuteGetCodPercipiente(ByVal strDitta As String, ByVal bModAnagen As Boolean, ByVal lConto As Integer, _
                                                        ByRef dttPercip As DataTable) As Integer
    Throw New NotImplementedException("withholding")
  End Function

  ''' <summary>Returns the highest payment instalment number of withholding lProgr.</summary>
  Public Overridable Function RitenuteGetMaxNumrataPag(ByVal strDitta As String, ByVal lProgr As Integer) As Integer
    Throw New NotImplementedException("withholding")
  End Function

  ''' <summary>Returns the message text listing the payments linked to withholding lProgr.</summary>
  Public Overridable Function RitenuteGetMgsboxPagamentiAssociati(ByVal strDitta As String, ByVal lProgr As Integer) As String
    Throw New NotImplementedException("withholding")
  End Function

  ''' <summary>Fills dttOut with the payments that refer to the invoice strDatreg/lNumreg.</summary>
  Public Overridable Function RitenuteGetPagamDaFattura(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                                        ByRef dttOut As DataTable) As Boolean
    Throw New NotImplementedException("withholding")
  End Function

  ''' <summary>Fills dttOut with one row of totals (Pagato, Compens, … Totfat) paid on withholding lProgr by other registrations.</summary>
  Public Overridable Function RitenuteGetSummPagatoNoRegCorr(ByVal strDitta As String, ByVal lProgr As Integer, ByVal strDatreg As String, _
                                                             ByVal lNumreg As Integer, ByRef dttOut As DataTable) As Boolean
    Throw New NotImplementedException("withholding")
  End Function

  ''' <summary>Fills dttOut with the RITENUT record of progressive lProgr.</summary>
  Public Overridable Function RitenuteLegRitenutaRkAll(ByVal strDitta As String, ByVal lProgr As Integer, ByRef dttOut As DataTable) As Boolean
    Throw New NotImplementedException("withholding")
  End Function

#End Region

#Region " Professionals "

  ''' <summary>Adds to dsShared a "SALDI" table with the open balances of the professional's invoices of account lConto.</summary>
  Public Overridable Function GetSaldiFattureProfess(ByVal strDitta As String, ByVal lConto As Integer, ByVal strSegno As String, _
                                                     ByRef dsShared As DataSet, ByVal dImporto As Decimal, ByVal strDatreg As String, _
                                                     ByVal lNumreg As Integer, ByVal nRiga As Integer, ByVal bCliente As Boolean, _
                                                     ByVal bFattura As Boolean, ByVal bRitAcconto As Boolean) As Boolean
    Throw New NotImplementedException("professionals")
  End Function

  ''' <summary>Returns the comma-separated list of cash/bank accounts (an_totcron 16).</summary>
  Public Overridable Function ProfessGetAnagra_totcron16(ByVal strDitta As String) As String
    Throw New NotImplementedException("professionals")
  End Function

  ''' <summary>Returns the message text listing the collections linked to invoice line nRiga of the registration.</summary>
  Public Overridable Function ProfessGetMgsboxIncassiAssociati(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                                               ByVal nRiga As Integer) As String
    Throw New NotImplementedException("professionals")
  End Function

  ''' <summary>Fills dttOut with the collections/payments registered against the invoice strDatreg/lNumreg.</summary>
  Public Overridable Function ProfessGetRegIncassiDaFattura(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                                            ByRef dttOut As DataTable) As Boolean
    Throw New NotImplementedException("professionals")
  End Function

  ''' <summary>Fills dttOut with the PRFATT invoice rows of key strChiave, series nSerie and number nNumero.</summary>
  Public Overridable Function ProfessLegPrfattRkAll(ByVal strDitta As String, ByVal strChiave As String, ByVal nSerie As Integer, _
                                                    ByVal nNumero As Integer, ByRef dttOut As DataTable) As Boolean
    Throw New NotImplementedException("professionals")
  End Function

#End Region

End Class
