Option Strict Off
Option Explicit On

''' <summary>
''' Data layer of the journal-entry entity CLECGPRIN: every member that the entity calls on oCldPrin.
''' </summary>
Public Class CLDCGPRIN
  Inherits CLD__BASE

#Region " Registrations "

  ''' <summary>Loads a registration (or prepares a new one) into dsPrin and returns, ByRef, its causal row, VAT registers/protocols and flags; False with strImpBollo set to a message on failure.</summary>
  Public Overridable Function Apri(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, ByRef strPnint As String, _
                                   ByVal bTestaPnInt As Boolean, ByRef dsPrin As DataSet, ByVal lModuliAbilitatiDitta As Integer, _
                                   ByVal bGestRatei As Boolean, ByVal bProfessionista As Boolean, ByVal bRitenute As Boolean, ByVal bCespiti As Boolean, _
                                   ByRef bRegistrazIva As Boolean, ByRef bGiroAutom As Boolean, ByRef bAutoDoubleIvaSTD As Boolean, _
                                   ByRef bCausaleSpecifica As Boolean, ByRef dttTabcauc As DataTable, ByRef nEscomp As Integer, _
                                   ByRef bRegNonModifCanc As Boolean, ByRef strTregiva1 As String, ByRef nRegiva1 As Integer, _
                                   ByRef strAlfpro1 As String, ByRef nNumpro1 As Integer, ByRef strTregiva2 As String, ByRef nRegiva2 As Integer, _
                                   ByRef strAlfpro2 As String, ByRef nNumpro2 As Integer, ByRef bCausale99 As Boolean, _
                                   ByRef strImpBollo As String, ByRef bCa2 As Boolean, ByRef lIIttproesebappo As Integer, _
                                   ByRef lIItttasks As Integer) As Boolean
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Saves (new/update) or deletes ("D") the registration in dsShared in one transaction; returns ByRef the protocol/document numbers used and szErr ("", "NUMPRO1_N:", "NUMPRO2_N:", "NUMDOCNEW:" or a message).</summary>
  Public Overridable Function Salva(ByVal strDitta As String, ByRef dsShared As DataSet, ByVal strState As String, ByVal strDatreg As String, _
                                    ByVal lNumeroReg As Integer, ByVal nIvaDiff As Integer, ByVal bRegistrazIva As Boolean, ByVal strPnint As String, _
                                    ByVal lContoCF As Integer, ByVal nAnnpar As Integer, ByVal strAlfpar As String, ByVal lNumpar As Integer, _
                                    ByVal lModuliAbilitatiDitt As Integer, ByVal dttPrinot As DataTable, ByVal bProfessionista As Boolean, _
                                    ByVal bRitenute As Boolean, ByVal bCespiti As Boolean, ByVal strMargine As String, _
                                    ByVal bNoGiroContiSospesi As Boolean, ByVal bGiroAutom As Boolean, ByVal lCurContiva2 As Integer, _
                                    ByVal strSegnoContiva2 As String, ByVal strTregiva2 As String, ByVal nRegiva2 As Integer, _
                                    ByRef nNumpro2 As Integer, ByVal strAlfpro2 As String, ByVal strObbnpro As String, _
                                    ByVal bForzaProt1 As Boolean, ByVal bForzaProt2 As Boolean, ByVal dTiporelProtNum As Integer, _
                                    ByVal dTiporelProtNum2 As Integer, ByVal strTregiva1 As String, ByVal nRegiva1 As Integer, _
                                    ByVal strAlfpro1 As String, ByRef nNumpro1 As Integer, ByVal strObbndoc As String, _
                                    ByVal bConfnumdoc As Boolean, ByVal strAlfDoc As String, ByRef lNumdoc As Integer, _
                                    ByVal strDescauc As String, ByVal nCodCcos As Integer, ByRef szErr As String, ByVal bCa2 As Boolean, _
                                    ByVal bGestPrincomp As Boolean, ByVal lContoClientiCRB As Integer, ByVal bNoControp As Boolean, _
                                    ByVal bModDII As Boolean) As Boolean
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Cancels the register-table entry (TABREGB) of the registration strDatreg/lNumreg.</summary>
  Public Overridable Function AnnullaTabregb(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Returns the current balance of account lConto for the fiscal year (and the previous one when the company keeps two open years).</summary>
  Public Overridable Function CalcolaSaldoAttuale(ByVal strDitta As String, ByVal lConto As Integer, ByVal nEscomp As Integer, _
                                                  ByVal nEscompPrec As Integer, ByVal bDoppioEsercizio As Boolean) As Decimal
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Loads the counter-entry lines (CAUCSET) of causal nCausale into dsShared.</summary>
  Public Overridable Function CaricaArrayCaucset(ByVal nCausale As Integer, ByVal bRicarica As Boolean, ByRef dsShared As DataSet) As Boolean
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Checks that the document number/series is not already used for the account; returns False with the message in strMsg when it is.</summary>
  Public Overridable Function ControllaNumdoc(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                              ByVal bControllaNumdoc As Boolean, ByVal lConto As Integer, ByVal lNumdoc As Integer, _
                                              ByVal strAlfdoc As String, ByVal strDatdoc As String, ByVal strAlfpro As String, _
                                              ByVal nNumpro As Integer, ByVal nVerDocIva As Integer, ByRef strMsg As String) As Boolean
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Fills dttOut with the document-number series valid at strData (tb_numserie, tb_numprog, tb_numval).</summary>
  Public Overridable Function ControllaSeriedoc(ByVal strDitta As String, ByVal strData As String, ByRef dttOut As DataTable) As Boolean
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Finds the customer/supplier account with the given VAT number or tax code; returns it (0 if none) and the number of matches in nNumconti.</summary>
  Public Overridable Function GetContoFromPiCf(ByVal strDitta As String, ByVal strTipoConto As String, ByVal strPariva As String, _
                                               ByVal strCodfis As String, ByRef nNumconti As Integer) As Integer
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Fills dsOut with the registrations matching the filter (type, causal, account, date range), at most nMaxRow rows.</summary>
  Public Overridable Function GetDataGriFilt(ByVal strDitta As String, ByVal strTipo As String, ByVal nCausale As Integer, _
                                             ByVal lConto As Integer, ByVal strDatIni As String, ByVal strDatFin As String, _
                                             ByVal nMaxRow As Integer, ByRef dsOut As DataSet) As Boolean
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Returns the last registration date used in fiscal year nEscomp.</summary>
  Public Overridable Function GetLastDatReg(ByVal strDitta As String, ByVal nEscomp As Integer) As Date
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Returns the number of journal records (PRINOT) in the database.</summary>
  Public Overridable Function GetPrinotNRecord() As Integer
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Returns in strDtLiquidef the date of the last VAT settlement already paid by F24.</summary>
  Public Overridable Function GetUltimaLiquiInF24(ByVal strDitta As String, ByRef strDtLiquidef As String) As Boolean
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Tells whether the registration is already printed on the stamped (definitive) VAT registers.</summary>
  Public Overridable Function IsRegivaSuBollati(ByVal strDitta As String, ByVal dttDitta As DataTable, ByVal strDatreg As String, _
                                                ByVal lNumreg As Integer) As Boolean
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Takes and returns the next registration number for the company at date strDatreg.</summary>
  Public Overridable Function LegAggRegcDitt(ByVal strDitta As String, ByVal strDatreg As String) As Integer
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Reads a numbering counter (type "A" document, "P" protocol, "Q" partita, "RT", "MU" …) for series and year; returns the number to use.</summary>
  Public Overridable Function LegNuma(ByVal strDitta As String, ByVal strTipoNum As String, ByVal strSerie As String, _
                                      ByVal nAnno As Integer, ByVal bIncrementa As Boolean) As Integer
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Updates a numbering counter (type, series, year) with lNumero and returns the number actually assigned.</summary>
  Public Overridable Function AggNuma(ByVal strDitta As String, ByVal strTipoNum As String, ByVal strSerie As String, _
                                      ByVal nAnno As Integer, ByVal lNumero As Integer, ByVal bFlag1 As Boolean, _
                                      ByVal bFlag2 As Boolean, ByVal strParam As String, ByVal oParam As Object) As Integer
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Returns the last counter account used with this causal and customer/supplier (0 if none).</summary>
  Public Overridable Function RegIvaGetLastContropUsata(ByVal strDitta As String, ByVal lContoCF As Integer, ByVal nCausale As Integer) As Integer
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Returns the type of account lConto ("K" cost, "R" revenue, …); note the account comes before the company.</summary>
  Public Overridable Function RitornaTipoConto(ByVal lConto As Integer, ByVal strDitta As String) As String
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Returns the account linked to counter code lContr (0 if none).</summary>
  Public Overridable Function TrovaContoDaCodcontr(ByVal strDitta As String, ByVal lContr As Integer) As Integer
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Resolves an account from a counter code and/or an account code; returns the account (0 if unresolved).</summary>
  Public Overridable Function TrovaContoDaContrEConto(ByVal strDitta As String, ByVal lContr As Integer, ByVal lConto As Integer) As Integer
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Finds the registration holding a VAT protocol; returns True and its date and number in strDatregOut/lNumregOut.</summary>
  Public Overridable Function TrovaNumregFromNumprot(ByVal strDitta As String, ByVal strTregiva As String, ByVal nRegiva As Integer, _
                                                     ByVal nAnnoIva As Integer, ByVal strAlfprot As String, ByVal lNumprot As Integer, _
                                                     ByRef strDatregOut As String, ByRef lNumregOut As Integer) As Boolean
    Throw New NotImplementedException("registrations")
  End Function

  ''' <summary>Validates a general-ledger account against ledger, mandatory-proposal, account type and currency; False with the error in strMsg, or True with a question in strMsg.</summary>
  Public Overridable Function ValContoCG(ByVal strDitta As String, ByVal strConto As String, ByVal nMastro As Integer, _
                                         ByVal strPropobb As String, ByVal strTipoConto As String, ByVal nValuta As Integer, _
                                         ByRef strMsg As String) As Boolean
    Throw New NotImplementedException("registrations")
  End Function

#End Region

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

#Region " Currency "

  ''' <summary>Stores exchange rate dCambio for currency nCodValu at date strData.</summary>
  Public Overridable Function AggiornaCambio(ByVal nCodValu As Integer, ByVal strData As String, ByVal dCambio As Decimal, _
                                             ByVal bSovrascrivi As Boolean) As Boolean
    Throw New NotImplementedException("currency")
  End Function

  ''' <summary>Returns the exchange rate of currency nCodValu valid at date strData.</summary>
  Public Overridable Function CercaCambioDiOggi(ByVal nCodValu As Integer, ByVal strData As String) As Decimal
    Throw New NotImplementedException("currency")
  End Function

  ''' <summary>Converts foreign amount dImpval of currency nCodValu into the base currency at rate dCambio (or the rate at dtData); bCancel is set when the conversion is refused.</summary>
  Public Overridable Function ConvImpValuta(ByVal strDitta As String, ByVal bInversa As Boolean, ByVal dImpval As Decimal, _
                                            ByVal nCodValu As Integer, ByVal dtData As Date, ByVal dCambio As Decimal, _
                                            Optional ByRef bCancel As Boolean = False) As Decimal
    Throw New NotImplementedException("currency")
  End Function

  ''' <summary>Returns the number of decimals of currency nCodValu (0 = base currency).</summary>
  Public Overridable Function TrovaNdec(ByVal nCodValu As Integer) As Integer
    Throw New NotImplementedException("currency")
  End Function

#End Region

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

#Region " Fixed assets "

  ''' <summary>Returns the highest movement line number (me_riga) recorded for asset lCodcesp.</summary>
  Public Overridable Function GetMaxRigaMovcesp(ByVal strDitta As String, ByVal lCodcesp As Integer) As Integer
    Throw New NotImplementedException("fixed assets")
  End Function

  ''' <summary>Tells whether asset lCodcesp has secondary assets linked to it.</summary>
  Public Overridable Function MovcespHasCespitiCollegati(ByVal strDitta As String, ByVal lCodcesp As Integer) As Boolean
    Throw New NotImplementedException("fixed assets")
  End Function

  ''' <summary>Tells whether asset lCodcesp is linked to a main asset.</summary>
  Public Overridable Function MovcespIsCespiteCollegato(ByVal strDitta As String, ByVal lCodcesp As Integer) As Boolean
    Throw New NotImplementedException("fixed assets")
  End Function

#End Region

#Region " Used goods "

  ''' <summary>Fills dttOut with the movements (mu_tipmov, mu_datregr …) of used-goods code nCodusat.</summary>
  Public Overridable Function GetMovusat(ByVal strDitta As String, ByVal nCodusat As Integer, ByRef dttOut As DataTable) As Boolean
    Throw New NotImplementedException("used goods")
  End Function

  ''' <summary>Tells whether used-goods code nCodusat has been sold in a registration other than this one.</summary>
  Public Overridable Function IsUsatCedutoInAltraReg(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                                     ByVal nRiga As Integer, ByVal nCodusat As Integer) As Boolean
    Throw New NotImplementedException("used goods")
  End Function

#End Region

End Class
