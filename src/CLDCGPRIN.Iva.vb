Option Strict Off
Option Explicit On

Partial Public Class CLDCGPRIN

#Region " VAT "

  ''' <summary>Returns the VAT amount of taxable dImponib at VAT code nCodiva, rounded to nDec decimals.</summary>
  Public Overridable Function CalcolaIva(ByVal dImponib As Decimal, ByVal nCodiva As Integer, ByVal nDec As Integer) As Decimal
    Throw New NotImplementedException("VAT")
  End Function

  ''' <summary>Splits a VAT-inclusive amount into taxable amount and VAT (ByRef dImponib, dImposta), rounded to nDec decimals.</summary>
  Public Overridable Sub Scorporo(ByVal dImportoIvato As Decimal, ByVal nCodiva As Integer, ByRef dImponib As Decimal, _
                                  ByRef dImposta As Decimal, ByVal nDec As Integer)
    Throw New NotImplementedException("VAT")
  End Sub

  ''' <summary>Returns the last definitive VAT-register print date (date string) for the registers and year given.</summary>
  Public Overridable Function CheckDatregIVA(ByVal strDitta As String, ByVal strTregiva1 As String, ByVal strTregiva2 As String, _
                                             ByVal nAnno As Integer, ByVal nRegiva1 As Integer, ByVal nRegiva2 As Integer) As String
    Throw New NotImplementedException("VAT")
  End Function

  ''' <summary>Fills dttOut with the VAT codes (mi_codiva) of the invoice strDatreg/lNumreg.</summary>
  Public Overridable Function GetCodivaInFattura(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                                 ByRef dttOut As DataTable) As Boolean
    Throw New NotImplementedException("VAT")
  End Function

  ''' <summary>Fills dsOut with the intent declarations of account lConto valid at strDatval.</summary>
  Public Overridable Function GetDichint(ByVal strDitta As String, ByVal lConto As Integer, ByVal strTipo As String, _
                                         ByVal bFlag1 As Boolean, ByVal bFlag2 As Boolean, ByVal bFlag3 As Boolean, _
                                         ByVal strDatval As String, ByRef dsOut As DataSet) As Boolean
    Throw New NotImplementedException("VAT")
  End Function

  ''' <summary>Returns in lProgr the progressive of the intra-EU record linked to the registration.</summary>
  Public Overridable Function GetIntrac(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                        ByRef lProgr As Integer) As Boolean
    Throw New NotImplementedException("VAT")
  End Function

  ''' <summary>Fills dttOut with the deferred-VAT payment rows that refer to the registration.</summary>
  Public Overridable Function GetMovivaIedPag(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                              ByVal strPnint As String, ByRef dttOut As DataTable) As Boolean
    Throw New NotImplementedException("VAT")
  End Function

  ''' <summary>Fills nCodIvaOk() with the VAT codes a deferred-VAT credit note may use, taken from the original invoice.</summary>
  Public Overridable Function GetNotaCredIEDCodIvaAllowed(ByVal strDitta As String, ByVal strDatregr As String, ByVal lNumregr As Integer, _
                                                          ByRef nCodIvaOk() As Integer) As Boolean
    Throw New NotImplementedException("VAT")
  End Function

  ''' <summary>Returns how many VAT registers of type strTregiva exist for year nAnno.</summary>
  Public Overridable Function GetnRegIvaPerAnno(ByVal strDitta As String, ByVal strTregiva As String, ByVal nAnno As Integer) As Integer
    Throw New NotImplementedException("VAT")
  End Function

  ''' <summary>Adds to dsOut a "SALDI" table with the open deferred-VAT balances of account lConto.</summary>
  Public Overridable Function GetSaldiIvaDiff(ByVal strDitta As String, ByVal lConto As Integer, ByVal strDatreg As String, _
                                              ByVal lNumreg As Integer, ByVal strSegno As String, ByRef dsOut As DataSet) As Boolean
    Throw New NotImplementedException("VAT")
  End Function

  ''' <summary>Fills dttOut with the VAT register and activity data (TABDURI/TABATTI) of register nRegiva for year nAnno.</summary>
  Public Overridable Function GetTabduriTabatti(ByVal strDitta As String, ByVal strTregiva As String, ByVal nRegiva As Integer, _
                                                ByVal nAnno As Integer, ByRef dttOut As DataTable) As Boolean
    Throw New NotImplementedException("VAT")
  End Function

  ''' <summary>Tells whether the deferred-VAT invoice strDatreg/lNumreg has already been (partly) collected.</summary>
  Public Overridable Function IsFatturaIEDInc(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean
    Throw New NotImplementedException("VAT")
  End Function

  ''' <summary>Tells whether the customer/supplier lConto has intent declarations.</summary>
  Public Overridable Function IsSoggettoconDichiarazioni(ByVal strDitta As String, ByVal lConto As Integer) As Boolean
    Throw New NotImplementedException("VAT")
  End Function

  ''' <summary>Fills dsOut with the rows of a simple lookup table (e.g. "TABTACQ").</summary>
  Public Overridable Function LeggiTabellaSemplice(ByVal strDitta As String, ByVal strTabella As String, ByRef dsOut As DataSet) As Boolean
    Throw New NotImplementedException("VAT")
  End Function

  ''' <summary>Tells whether a registration with a later date already uses this register and protocol series; returns that date in strDatreg (which goes in as the registration date).</summary>
  Public Overridable Function ProtEDatregInProgressione(ByVal strDitta As String, ByVal strTregiva As String, ByVal nRegiva As Integer, _
                                                        ByVal nAnno As Integer, ByVal strAlfpro As String, ByRef strDatreg As String) As Boolean
    Throw New NotImplementedException("VAT")
  End Function

  ''' <summary>Returns in nRegnumco the last protocol number used for the register and series in year nAnno.</summary>
  Public Overridable Function ProtocolloInProgressione(ByVal strDitta As String, ByVal strTregiva As String, ByVal nRegiva As Integer, _
                                                       ByVal nAnno As Integer, ByVal strAlfpro As String, ByRef nRegnumco As Integer) As Boolean
    Throw New NotImplementedException("VAT")
  End Function

  ''' <summary>Tells whether protocol nNumpro/strAlfpro is already used in year nAnno; returns the date and number of the registration using it.</summary>
  Public Overridable Function ProtocolloUsatoNellAnno(ByVal strDitta As String, ByVal strTregiva As String, ByVal nRegiva As Integer, _
                                                      ByVal nAnno As Integer, ByVal nNumpro As Integer, ByVal strAlfpro As String, _
                                                      ByRef strDatreg As String, ByRef lNumreg As Integer) As Boolean
    Throw New NotImplementedException("VAT")
  End Function

  ''' <summary>Tells whether protocol series strAlfpro has been used in the year of strDatreg.</summary>
  Public Overridable Function SerieProtocolloUsataNellAnno(ByVal strDitta As String, ByVal strAlfpro As String, ByVal strDatreg As String) As Boolean
    Throw New NotImplementedException("VAT")
  End Function

  ''' <summary>Tells whether intent declaration nAnnDic/lNumDic of the customer/supplier type exists.</summary>
  Public Overridable Function TestDichint(ByVal strDitta As String, ByVal strTipoAnagr As String, ByVal nAnnDic As Integer, _
                                          ByVal lNumDic As Integer) As Boolean
    Throw New NotImplementedException("VAT")
  End Function

#End Region

End Class
