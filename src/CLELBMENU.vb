Option Strict Off
Option Explicit On

''' <summary>
''' The host's menu entity, shared by the entities it opens: the users' causal blocks (access
''' configuration) and the value date of bank movements.
''' </summary>
Public Class CLELBMENU

  Public oApp As CLE__APP
  Protected ocldBase As CLD__BASE

  Public Sub New(ByVal App As CLE__APP)
    oApp = App
    ocldBase = New CLD__BASE
    ocldBase.Init(oApp)
  End Sub

  ''' <summary>The blocks of the current user on the causals of module strModulo of the company.</summary>
  Public Function AccconfGetBlocchi(ByVal strDitta As String, ByVal strModulo As String, ByRef dttAccconf As DataTable) As Boolean
    dttAccconf = ocldBase.OpenRecordset("SELECT * FROM accconf WHERE codditt = @p0 AND acc_utente = @p1 AND acc_modulo = @p2", _
                                        strDitta, oApp.User.Nome, strModulo)
    Return True
  End Function

  ''' <summary>
  ''' False when a block of dttAccconf forbids the operation strOper (VIS, INS, MOD, CANC) on the
  ''' causal nCausale.
  ''' </summary>
  Public Function AccconfCheck(ByVal dttAccconf As DataTable, ByVal strOper As String, ByVal strDitta As String, ByVal strModulo As String, _
                               ByVal strTipork As String, ByVal nCodtdoc As Integer, ByVal nMagaz As Integer, ByVal lConto As Integer, _
                               ByVal nCausale As Integer) As Boolean
    If dttAccconf Is Nothing Then Return True
    Return dttAccconf.Select("codditt = " & CStrSQL(strDitta) & " AND acc_modulo = " & CStrSQL(strModulo) & _
                             " AND acc_codcauc = " & nCausale & " AND acc_" & strOper.ToLower & " = 'S'").Length = 0
  End Function

  ''' <summary>
  ''' The value date of a movement on the bank account lConto with causal nCausale: the
  ''' registration date moved by the account's value days for that causal.
  ''' </summary>
  Public Function CalcolaDataValuta(ByVal strDitta As String, ByVal nBanca As Integer, ByVal lConto As Integer, ByVal nCausale As Integer, _
                                    ByVal strDatreg As String, ByVal bLavorativi As Boolean) As Date
    Dim oGiorni As Object = ocldBase.GetValue("SELECT bv_giorni FROM bancval WHERE codditt = @p0 AND bv_conto = @p1 AND bv_causale = @p2", _
                                              strDitta, lConto, nCausale)
    Return NTSCDate(strDatreg).AddDays(NTSCInt(oGiorni))
  End Function

End Class
