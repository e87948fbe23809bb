Option Strict Off
Option Explicit On

''' <summary>
''' Data layer of the journal-entry entity CLECGPRIN: every member that the entity calls on oCldPrin.
''' </summary>
Partial Public Class CLDCGPRIN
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
    Dim oData As Object = GetValue("SELECT tb_dtulliqf24 FROM tabanaz WHERE codditt = @p0", strDitta)
    strDtLiquidef = NTSCDate(oData).ToShortDateString
    Return Not TypeOf oData Is DBNull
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
    If lContr = 0 Then Return 0
    Return NTSCInt(GetValue("SELECT tb_conto FROM tabcontr WHERE codditt = @p0 AND tb_codcontr = @p1", strDitta, lContr))
  End Function

  ''' <summary>Resolves an account from a counter code and/or an account code; returns the account (0 if unresolved).</summary>
  Public Overridable Function TrovaContoDaContrEConto(ByVal strDitta As String, ByVal lContr As Integer, ByVal lConto As Integer) As Integer
    If lConto <> 0 AndAlso ValCodiceDb(lConto.ToString, strDitta, "ANAGRA", "N") Then Return lConto
    Return TrovaContoDaCodcontr(strDitta, lContr)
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

End Class
