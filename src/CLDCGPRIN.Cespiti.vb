Option Strict Off
Option Explicit On

Partial Public Class CLDCGPRIN

#Region " Fixed assets "

  ''' <summary>Returns the highest movement line number (me_riga) recorded for asset lCodcesp (0 when it has none).</summary>
  Public Overridable Function GetMaxRigaMovcesp(ByVal strDitta As String, ByVal lCodcesp As Integer) As Integer
    Return NTSCInt(GetValue("SELECT COALESCE(MAX(me_riga), 0) FROM movcesp WHERE codditt = @p0 AND me_codcesp = @p1", _
                            strDitta, lCodcesp))
  End Function

  ''' <summary>Tells whether asset lCodcesp has secondary assets linked to it (anacesp.ae_cespcoll = lCodcesp).</summary>
  Public Overridable Function MovcespHasCespitiCollegati(ByVal strDitta As String, ByVal lCodcesp As Integer) As Boolean
    Return CBool(GetValue("SELECT EXISTS (SELECT 1 FROM anacesp WHERE codditt = @p0 AND ae_cespcoll = @p1 AND ae_codcesp <> @p1)", _
                          strDitta, lCodcesp))
  End Function

  ''' <summary>Tells whether asset lCodcesp is linked to a main asset (its ae_cespcoll is set).</summary>
  Public Overridable Function MovcespIsCespiteCollegato(ByVal strDitta As String, ByVal lCodcesp As Integer) As Boolean
    Return CBool(GetValue("SELECT EXISTS (SELECT 1 FROM anacesp WHERE codditt = @p0 AND ae_codcesp = @p1 AND ae_cespcoll <> 0)", _
                          strDitta, lCodcesp))
  End Function

#End Region

#Region " Used goods "

  ''' <summary>
  ''' Fills dttOut (the caller's table) with the saved movements of used-goods code nCodusat, oldest
  ''' registration first (mu_tipmov, mu_datregr …). True when they could be read.
  ''' </summary>
  Public Overridable Function GetMovusat(ByVal strDitta As String, ByVal nCodusat As Integer, ByRef dttOut As DataTable) As Boolean
    dttOut = OpenRecordsetIn(If(dttOut, New DataTable), "SELECT * FROM movusat WHERE codditt = @p0 AND mu_codusat = @p1" & _
                             " ORDER BY mu_datregr, mu_numregr, mu_progr", strDitta, nCodusat)
    Return True
  End Function

  ''' <summary>
  ''' Tells whether used-goods code nCodusat has a saved sale (mu_tipmov 'V') other than on VAT row nRiga
  ''' of registration strDatreg/lNumreg: in another registration, or on another VAT row of this one.
  ''' </summary>
  Public Overridable Function IsUsatCedutoInAltraReg(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                                     ByVal nRiga As Integer, ByVal nCodusat As Integer) As Boolean
    Return CBool(GetValue("SELECT EXISTS (SELECT 1 FROM movusat WHERE codditt = @p0 AND mu_codusat = @p1 AND mu_tipmov = 'V'" & _
                          " AND NOT (mu_datregr = @p2 AND mu_numregr = @p3 AND mu_rigaregr = @p4))", _
                          strDitta, nCodusat, NTSCDate(strDatreg), lNumreg, nRiga))
  End Function

#End Region

End Class
