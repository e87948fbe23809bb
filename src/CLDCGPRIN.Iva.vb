Option Strict Off
Option Explicit On

Partial Public Class CLDCGPRIN

#Region " VAT "

  ''' <summary>
  ''' The company of the last VAT call that named one: CalcolaIva and Scorporo get no company from
  ''' the entity, so they read the VAT code of this one.
  ''' </summary>
  Protected strDittaIva As String = ""

  ''' <summary>The rate (tb_aliq) of VAT code nCodiva of the company of strDittaIva (while no VAT call has named one yet, of the first company having the code); 0 when the code does not exist.</summary>
  Protected Function AliquotaIva(ByVal nCodiva As Integer) As Decimal
    Return NTSCDec(GetValue("SELECT tb_aliq FROM tabciva WHERE tb_codciva = @p0 AND (codditt = @p1 OR @p1 = '') " & _
                            "ORDER BY codditt LIMIT 1", nCodiva, strDittaIva))
  End Function

  ''' <summary>Returns the VAT amount of taxable dImponib at VAT code nCodiva, rounded to nDec decimals.</summary>
  Public Overridable Function CalcolaIva(ByVal dImponib As Decimal, ByVal nCodiva As Integer, ByVal nDec As Integer) As Decimal
    Return ArrDbl(dImponib * AliquotaIva(nCodiva) / 100, nDec)
  End Function

  ''' <summary>Splits a VAT-inclusive amount into taxable amount and VAT (ByRef dImponib, dImposta), rounded to nDec decimals.</summary>
  Public Overridable Sub Scorporo(ByVal dImportoIvato As Decimal, ByVal nCodiva As Integer, ByRef dImponib As Decimal, _
                                  ByRef dImposta As Decimal, ByVal nDec As Integer)
    If nDec < 0 Then nDec = oApp.NDecImporti
    dImponib = ArrDbl(dImportoIvato * 100 / (100 + AliquotaIva(nCodiva)), nDec)
    dImposta = dImportoIvato - dImponib
  End Sub

  ''' <summary>Returns the last definitive VAT-register print date (date string) for the registers and year given.</summary>
  Public Overridable Function CheckDatregIVA(ByVal strDitta As String, ByVal strTregiva1 As String, ByVal strTregiva2 As String, _
                                             ByVal nAnno As Integer, ByVal nRegiva1 As Integer, ByVal nRegiva2 As Integer) As String
    strDittaIva = strDitta
    Return NTSCDate(GetValue("SELECT max(tb_dtulst) FROM tabregb WHERE codditt = @p0 AND tb_anno = @p1 AND " & _
                             "((tb_tiporeg = @p2 AND tb_nreg = @p3) OR (tb_tiporeg = @p4 AND tb_nreg = @p5))", _
                             strDitta, nAnno, strTregiva1, nRegiva1, strTregiva2, nRegiva2)).ToShortDateString
  End Function

  ''' <summary>Fills dttOut with the VAT codes (mi_codiva) of the invoice strDatreg/lNumreg.</summary>
  Public Overridable Function GetCodivaInFattura(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                                 ByRef dttOut As DataTable) As Boolean
    strDittaIva = strDitta
    dttOut = OpenRecordsetIn(If(dttOut, New DataTable), "SELECT mi_codiva FROM moviva WHERE codditt = @p0 AND mi_datreg = @p1 AND " & _
                             "mi_numreg = @p2 GROUP BY mi_codiva ORDER BY min(mi_riga)", strDitta, NTSCDate(strDatreg), lNumreg)
    Return True
  End Function

  ''' <summary>Fills dsOut (table DICHINT) with the intent declarations of account lConto valid at strDatval.</summary>
  Public Overridable Function GetDichint(ByVal strDitta As String, ByVal lConto As Integer, ByVal strTipo As String, _
                                         ByVal bFlag1 As Boolean, ByVal bFlag2 As Boolean, ByVal bFlag3 As Boolean, _
                                         ByVal strDatval As String, ByRef dsOut As DataSet) As Boolean
    If dsOut Is Nothing Then dsOut = New DataSet
    If dsOut.Tables.Contains("DICHINT") Then dsOut.Tables.Remove("DICHINT")
    Dim dtt As DataTable = OpenRecordset("SELECT * FROM dichint WHERE codditt = @p0 AND di_conto = @p1 AND " & _
                                         "di_datini <= @p2 AND di_datfin >= @p2 ORDER BY di_anno, di_numero", _
                                         strDitta, lConto, NTSCDate(strDatval))
    dtt.TableName = "DICHINT"
    dsOut.Tables.Add(dtt)
    Return True
  End Function

  ''' <summary>Returns in lProgr the progressive of the intra-EU record linked to the registration; False when there is none.</summary>
  Public Overridable Function GetIntrac(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                        ByRef lProgr As Integer) As Boolean
    Dim oProgr As Object = GetValue("SELECT ic_progr FROM intrac WHERE codditt = @p0 AND ic_datreg = @p1 AND ic_numreg = @p2 " & _
                                    "ORDER BY ic_progr LIMIT 1", strDitta, NTSCDate(strDatreg), lNumreg)
    lProgr = NTSCInt(oProgr)
    Return Not TypeOf oProgr Is DBNull
  End Function

  ''' <summary>Fills dttOut with the journal lines of other registrations that collect or pay the deferred-VAT invoice strDatreg/lNumreg.</summary>
  Public Overridable Function GetMovivaIedPag(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                              ByVal strPnint As String, ByRef dttOut As DataTable) As Boolean
    dttOut = OpenRecordsetIn(If(dttOut, New DataTable), "SELECT * FROM prinot WHERE codditt = @p0 AND pn_ieddatregr = @p1 AND " & _
                             "pn_iednumregr = @p2 AND NOT (pn_datreg = @p1 AND pn_numreg = @p2) " & _
                             "ORDER BY pn_datreg, pn_numreg, pn_riga", strDitta, NTSCDate(strDatreg), lNumreg)
    Return True
  End Function

  ''' <summary>Fills nCodIvaOk() (indexes 0 to 10) with the VAT codes a deferred-VAT credit note may use, taken from the original invoice.</summary>
  Public Overridable Function GetNotaCredIEDCodIvaAllowed(ByVal strDitta As String, ByVal strDatregr As String, ByVal lNumregr As Integer, _
                                                          ByRef nCodIvaOk() As Integer) As Boolean
    Dim dtt As DataTable = Nothing
    GetCodivaInFattura(strDitta, strDatregr, lNumregr, dtt)
    For i As Integer = 0 To Math.Min(dtt.Rows.Count, nCodIvaOk.Length) - 1
      nCodIvaOk(i) = NTSCInt(dtt.Rows(i)("mi_codiva"))
    Next
    Return True
  End Function

  ''' <summary>Returns how many VAT registers of type strTregiva exist for year nAnno.</summary>
  Public Overridable Function GetnRegIvaPerAnno(ByVal strDitta As String, ByVal strTregiva As String, ByVal nAnno As Integer) As Integer
    strDittaIva = strDitta
    Return NTSCInt(GetValue("SELECT count(*) FROM tabduri WHERE codditt = @p0 AND tb_tiporeg = @p1 AND tb_anno = @p2", _
                            strDitta, strTregiva, nAnno))
  End Function

  ''' <summary>Adds to dsOut a "SALDI" table with the open deferred-VAT invoices of account lConto and what is left to collect or pay of each (rx_residuo).</summary>
  Public Overridable Function GetSaldiIvaDiff(ByVal strDitta As String, ByVal lConto As Integer, ByVal strDatreg As String, _
                                              ByVal lNumreg As Integer, ByVal strSegno As String, ByRef dsOut As DataSet) As Boolean
    Dim dtt As DataTable = OpenRecordset( _
      "SELECT f.pn_datreg AS rx_datreg, f.pn_numreg AS rx_numreg, f.pn_riga AS rx_rigareg, f.pn_numdoc AS rx_numdoc, " & _
      "f.pn_alfdoc AS rx_alfdoc, f.pn_datdoc AS rx_datdoc, f.pn_dare + f.pn_avere AS rx_importo, " & _
      "f.pn_dare + f.pn_avere - coalesce((SELECT sum(p.pn_dare + p.pn_avere) FROM prinot p WHERE p.codditt = f.codditt AND " & _
      "p.pn_ieddatregr = f.pn_datreg AND p.pn_iednumregr = f.pn_numreg AND p.pn_iedrigaregr = f.pn_riga AND " & _
      "NOT (p.pn_datreg = f.pn_datreg AND p.pn_numreg = f.pn_numreg)), 0) AS rx_residuo " & _
      "FROM prinot f WHERE f.codditt = @p0 AND f.pn_conto = @p1 AND f.pn_ieddatregr = f.pn_datreg AND " & _
      "f.pn_iednumregr = f.pn_numreg AND f.pn_iedrigaregr = f.pn_riga ORDER BY f.pn_datreg, f.pn_numreg", strDitta, lConto)
    For Each dtr As DataRow In dtt.Select("rx_residuo <= 0")
      dtr.Delete()
    Next
    dtt.AcceptChanges()
    dtt.TableName = "SALDI"
    dsOut.Tables.Add(dtt)
    Return True
  End Function

  ''' <summary>
  ''' Fills dttOut with the register (TABDURI) of type strTregiva, number nRegiva and year nAnno
  ''' joined to its VAT activity (TABATTI); False when the register does not exist, True with no
  ''' rows when it has no activity.
  ''' </summary>
  Public Overridable Function GetTabduriTabatti(ByVal strDitta As String, ByVal strTregiva As String, ByVal nRegiva As Integer, _
                                                ByVal nAnno As Integer, ByRef dttOut As DataTable) As Boolean
    strDittaIva = strDitta
    dttOut = OpenRecordsetIn(If(dttOut, New DataTable), "SELECT r.*, a.* FROM tabduri r JOIN tabatti a ON a.codditt = r.codditt AND " & _
                             "a.tb_codatti = r.tb_ucodatti WHERE r.codditt = @p0 AND r.tb_tiporeg = @p1 AND r.tb_nreg = @p2 AND r.tb_anno = @p3", _
                             strDitta, strTregiva, nRegiva, nAnno)
    Return NTSCInt(GetValue("SELECT count(*) FROM tabduri WHERE codditt = @p0 AND tb_tiporeg = @p1 AND tb_nreg = @p2 AND tb_anno = @p3", _
                            strDitta, strTregiva, nRegiva, nAnno)) > 0
  End Function

  ''' <summary>Tells whether the deferred-VAT invoice strDatreg/lNumreg has already been (partly) collected or paid.</summary>
  Public Overridable Function IsFatturaIEDInc(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean
    Return NTSCInt(GetValue("SELECT count(*) FROM prinot WHERE codditt = @p0 AND pn_ieddatregr = @p1 AND pn_iednumregr = @p2 AND " & _
                            "NOT (pn_datreg = @p1 AND pn_numreg = @p2)", strDitta, NTSCDate(strDatreg), lNumreg)) > 0
  End Function

  ''' <summary>Tells whether the customer/supplier lConto has intent declarations.</summary>
  Public Overridable Function IsSoggettoconDichiarazioni(ByVal strDitta As String, ByVal lConto As Integer) As Boolean
    Return NTSCInt(GetValue("SELECT count(*) FROM dichint WHERE codditt = @p0 AND di_conto = @p1", strDitta, lConto)) > 0
  End Function

  ''' <summary>Fills dsOut with the rows of a simple lookup table of the company (table "TABTACQ": purchase types).</summary>
  Public Overridable Function LeggiTabellaSemplice(ByVal strDitta As String, ByVal strTabella As String, ByRef dsOut As DataSet) As Boolean
    Dim dtt As DataTable
    Select Case strTabella.ToUpper
      Case "TABTACQ"
        dtt = OpenRecordset("SELECT * FROM tabtacq WHERE codditt = @p0 ORDER BY tb_codtacq", strDitta)
      Case Else
        Return False
    End Select
    If dsOut Is Nothing Then dsOut = New DataSet
    If dsOut.Tables.Contains(strTabella.ToUpper) Then dsOut.Tables.Remove(strTabella.ToUpper)
    dtt.TableName = strTabella.ToUpper
    dsOut.Tables.Add(dtt)
    Return True
  End Function

  ''' <summary>Tells whether a registration with a later date already uses this register and protocol series; returns that date in strDatreg (which goes in as the registration date).</summary>
  Public Overridable Function ProtEDatregInProgressione(ByVal strDitta As String, ByVal strTregiva As String, ByVal nRegiva As Integer, _
                                                        ByVal nAnno As Integer, ByVal strAlfpro As String, ByRef strDatreg As String) As Boolean
    Dim oData As Object = GetValue("SELECT max(mi_datreg) FROM moviva WHERE codditt = @p0 AND mi_tregiva = @p1 AND mi_nregiva = @p2 AND " & _
                                   "mi_alfpro = @p3 AND extract(year FROM mi_datreg) = @p4 AND mi_datreg > @p5", _
                                   strDitta, strTregiva, nRegiva, strAlfpro, nAnno, NTSCDate(strDatreg))
    If TypeOf oData Is DBNull Then Return False
    strDatreg = NTSCDate(oData).ToShortDateString
    Return True
  End Function

  ''' <summary>Returns in nRegnumco the last protocol number used for the register and series in year nAnno.</summary>
  Public Overridable Function ProtocolloInProgressione(ByVal strDitta As String, ByVal strTregiva As String, ByVal nRegiva As Integer, _
                                                       ByVal nAnno As Integer, ByVal strAlfpro As String, ByRef nRegnumco As Integer) As Boolean
    nRegnumco = NTSCInt(GetValue("SELECT max(mi_numpro) FROM moviva WHERE codditt = @p0 AND mi_tregiva = @p1 AND mi_nregiva = @p2 AND " & _
                                 "mi_alfpro = @p3 AND extract(year FROM mi_datreg) = @p4", strDitta, strTregiva, nRegiva, strAlfpro, nAnno))
    Return True
  End Function

  ''' <summary>Tells whether protocol nNumpro/strAlfpro is already used in year nAnno; returns the date and number of the registration using it.</summary>
  Public Overridable Function ProtocolloUsatoNellAnno(ByVal strDitta As String, ByVal strTregiva As String, ByVal nRegiva As Integer, _
                                                      ByVal nAnno As Integer, ByVal nNumpro As Integer, ByVal strAlfpro As String, _
                                                      ByRef strDatreg As String, ByRef lNumreg As Integer) As Boolean
    Dim dtt As DataTable = OpenRecordset("SELECT mi_datreg, mi_numreg FROM moviva WHERE codditt = @p0 AND mi_tregiva = @p1 AND " & _
                                         "mi_nregiva = @p2 AND mi_alfpro = @p3 AND mi_numpro = @p4 AND extract(year FROM mi_datreg) = @p5 " & _
                                         "ORDER BY mi_datreg, mi_numreg LIMIT 1", strDitta, strTregiva, nRegiva, strAlfpro, nNumpro, nAnno)
    If dtt.Rows.Count = 0 Then Return False
    strDatreg = NTSCDate(dtt.Rows(0)("mi_datreg")).ToShortDateString
    lNumreg = NTSCInt(dtt.Rows(0)("mi_numreg"))
    Return True
  End Function

  ''' <summary>Tells whether protocol series strAlfpro has been used in the year of strDatreg.</summary>
  Public Overridable Function SerieProtocolloUsataNellAnno(ByVal strDitta As String, ByVal strAlfpro As String, ByVal strDatreg As String) As Boolean
    Return NTSCInt(GetValue("SELECT count(*) FROM moviva WHERE codditt = @p0 AND mi_alfpro = @p1 AND extract(year FROM mi_datreg) = @p2", _
                            strDitta, strAlfpro, NTSCDate(strDatreg).Year)) > 0
  End Function

  ''' <summary>Tells whether intent declaration nAnnDic/lNumDic of the customer/supplier type exists.</summary>
  Public Overridable Function TestDichint(ByVal strDitta As String, ByVal strTipoAnagr As String, ByVal nAnnDic As Integer, _
                                          ByVal lNumDic As Integer) As Boolean
    Return NTSCInt(GetValue("SELECT count(*) FROM dichint WHERE codditt = @p0 AND di_tipo = @p1 AND di_anno = @p2 AND di_numero = @p3", _
                            strDitta, strTipoAnagr, nAnnDic, lNumDic)) > 0
  End Function

#End Region

End Class
