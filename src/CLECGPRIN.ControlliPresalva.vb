' Pre-save checks on the accounting entry held in the shared DataSet dsShared, working from its
' PRINOT lines and, depending on the check, the linked PRIANA or PRIANA2 rows, SCADEN instalments
' and ANAGRA/TABPAGA records read through oCldPrin. ControllaPriana, ControllaPriana2 and
' TestPreSalvaStudi return True when the entry passes. On the first failure they raise a remote
' event with the message and return False. CheckExpireDate uses the opposite sense and returns
' True when saving must stop. ControllaScadenze_GestisciAcconti is the only one that writes: it
' adds or updates SCADEN rows for PRINOT lines whose partita holds the 1900 / '.' / 999999999
' placeholder. On an error, each one either rethrows a wrapped NTSException or reports the error
' as a remote event and falls through to the Boolean default False.
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_DB_STD

Partial Public Class CLECGPRIN
	Inherits CLE__BASN

#Region " Dichiarazioni "
  ' ****************************************************
  ' *** Parte delle dichiarazioni CLDCGPRIN inserita ***
  ' ****************************************************
#End Region

#Region " Metodi "
  ''' <summary>
  ''' Runs only when the causal row dttTabcauc.Rows(0) has tb_flacconto = "S"; otherwise it returns
  ''' True without touching SCADEN. Each matching PRINOT line is looked up in SCADEN by account,
  ''' partita, strDatreg and lNumeroReg. When nothing is found a new instalment is appended. When
  ''' exactly one unsettled row is found, that row's currency, side and amounts are refreshed. It
  ''' returns True unless an exception occurs.
  ''' </summary>
  Public Overridable Function ControllaScadenze_GestisciAcconti() As Boolean
    Const NomeSub As String = "ControllaScadenze_GestisciAcconti"
    Dim dtrSca() As DataRow = Nothing
    Dim dtrScadenze As DataRow
    Dim dttX As DataTable
    Dim lRataScadenza As Integer = 0

    dtrScadenze = Nothing
    dttX = New DataTable
    Try
      If CLN__STD.NTSCStr(dttTabcauc.Rows(0).Item("tb_flacconto")) <> "S" Then Return True

      ' Because the filter fixes annpar, alfpar and numpar, the SCADEN lookup below is built from
      ' those same placeholder values plus the line's pn_conto.
      For Each dtrRigaPrinot As DataRow In dsShared.Tables("PRINOT").Select("pn_riga > 0 AND pn_annpar = 1900 AND pn_alfpar = '.' AND pn_numpar = 999999999")
        lRataScadenza = 0
        ' Enhancement #20671: ricerca delle scadenze per la quadratura
        ' delle righe PRINOT con autocompensazione
        dtrSca = dsShared.Tables("SCADEN").Select("sc_conto = " & _
                                                  dtrRigaPrinot("pn_conto").ToString & _
                                                  " AND sc_annpar = " & _
                                                  dtrRigaPrinot("pn_annpar").ToString & _
                                                  " AND sc_alfpar = " & _
                                                  CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrRigaPrinot("pn_alfpar"))) & _
                                                  " AND sc_numpar = " & _
                                                  dtrRigaPrinot("pn_numpar").ToString & _
                                                  " AND sc_datreg = " & _
                                                  CLN__STD.CDataSQL(strDatreg) & _
                                                  " AND sc_numreg = " & lNumeroReg.ToString)
        ' === Inserisco riga di scadenza
        If dtrSca.Length = 0 Then
          ' The instalment number is one past the highest rata already stored for that account and
          ' partita; e.g. a stored maximum of 2 gives rata 3.
          lRataScadenza = oCldPrin.GetMaxRataScaden(strDittaCorrente, _
                                                    CLN__STD.NTSCInt(dtrRigaPrinot("pn_conto")), _
                                                    CLN__STD.NTSCInt(dtrRigaPrinot("pn_annpar")), _
                                                    CLN__STD.NTSCStr(dtrRigaPrinot("pn_alfpar")), _
                                                    CLN__STD.NTSCInt(dtrRigaPrinot("pn_numpar"))) + 1
          ' dttX receives the ANAGRA record of the account, and its first row supplies an_agente
          ' for sc_codcage further down; if dttX has no rows, Rows(0) throws and control goes to
          ' the Catch.
          oCldPrin.ValCodiceDb(dtrRigaPrinot("pn_conto").ToString, strDittaCorrente, "ANAGRA", "N", "", dttX)
          dsShared.Tables("SCADEN").Rows.Add(dsShared.Tables("SCADEN").NewRow)
          ' The row just added is the last one in the table, so it is fetched back by index Count
          ' - 1 to fill its columns.
          dtrScadenze = dsShared.Tables("SCADEN").Rows(dsShared.Tables("SCADEN").Rows.Count - 1)
          dtrScadenze("codditt") = strDittaCorrente
          dtrScadenze("sc_conto") = CLN__STD.NTSCInt(dtrRigaPrinot("pn_conto"))
          dtrScadenze("sc_annpar") = CLN__STD.NTSCInt(dtrRigaPrinot("pn_annpar"))
          dtrScadenze("sc_alfpar") = CLN__STD.NTSCStr(dtrRigaPrinot("pn_alfpar"))
          dtrScadenze("sc_numpar") = CLN__STD.NTSCInt(dtrRigaPrinot("pn_numpar"))
          dtrScadenze("sc_numrata") = lRataScadenza
          dtrScadenze("sc_datsca") = CLN__STD.NTSCDate(strDatreg)
          dtrScadenze("sc_causale") = dttTabcauc.Rows(0).Item("tb_codcauc")
          dtrScadenze("sc_descr") = DBNull.Value
          dtrScadenze("sc_darave") = CLN__STD.NTSCStr(dtrRigaPrinot("pn_darave"))
          ' Amounts are stored signed by side: with xx_importoda = 100 and pn_darave = "A",
          ' sc_importo becomes -100; with any other side it stays 100. sc_importoda keeps
          ' xx_importoda as it is.
          dtrScadenze("sc_importo") = IIf(dtrRigaPrinot("pn_darave").ToString = "A", _
                                            CLN__STD.NTSCDec(dtrRigaPrinot("xx_importoda")) * -1, CLN__STD.NTSCDec(dtrRigaPrinot("xx_importoda")))
          dtrScadenze("sc_importoda") = CLN__STD.NTSCDec(dtrRigaPrinot("xx_importoda"))
          ' The document date falls back to the registration date when strDatdoc is blank.
          dtrScadenze("sc_datdoc") = IIf(strDatdoc.Trim <> "", CLN__STD.NTSCDate(strDatdoc), CLN__STD.NTSCDate(strDatreg))
          dtrScadenze("sc_alfdoc") = strAlfDoc
          dtrScadenze("sc_numdoc") = lNumdoc
          ' nCodpagRDDefault wins when nonzero, otherwise nCodpagAcconti is used; the chosen code
          ' also drives the TABPAGA lookup below.
          dtrScadenze("sc_codpaga") = IIf(nCodpagRDDefault <> 0, nCodpagRDDefault, nCodpagAcconti)
          dtrScadenze("sc_tippaga") = 3
          dtrScadenze("sc_codvalu") = CLN__STD.NTSCInt(dtrRigaPrinot("pn_codvalu"))
          ' The currency amount follows the same sign rule as sc_importo, using xx_impvalda.
          dtrScadenze("sc_impval") = IIf(dtrRigaPrinot("pn_darave").ToString = "A", _
                                          CLN__STD.NTSCDec(dtrRigaPrinot("xx_impvalda")) * -1, CLN__STD.NTSCDec(dtrRigaPrinot("xx_impvalda")))
          dtrScadenze("sc_impvalda") = CLN__STD.NTSCDec(dtrRigaPrinot("xx_impvalda"))
          dtrScadenze("sc_codcage") = dttX.Rows(0).Item("an_agente")
          dtrScadenze("sc_cambio") = CLN__STD.NTSCDec(dtrRigaPrinot("pn_cambio"))
          dtrScadenze("sc_impfat") = dTotDoc
          dtrScadenze("sc_dtdist") = DBNull.Value
          dtrScadenze("sc_opdist") = DBNull.Value
          dtrScadenze("sc_dtsaldato") = DBNull.Value
          dtrScadenze("sc_datreg") = CLN__STD.NTSCDate(strDatreg)
          dtrScadenze("sc_numreg") = lNumeroReg
          dtrScadenze("sc_integr") = strPnint
          dtrScadenze("sc_cauval") = DBNull.Value

          ' dttX still holds the ANAGRA record; clearing it before the TABPAGA lookup lets Rows(0)
          ' below read the payment record's tb_codstpg.
          dttX.Clear()
          oCldPrin.ValCodiceDb(dtrScadenze("sc_codpaga").ToString, strDittaCorrente, "TABPAGA", "N", "", dttX)
          dtrScadenze("sc_codstpg") = dttX.Rows(0).Item("tb_codstpg")

          ' Data prevista bonifico
          dtrScadenze("sc_dtprevip") = CLN__STD.NTSCDate(strDatreg)
          ' AcceptChanges on the whole SCADEN table marks the new row, and any other pending
          ' change in that table, as Unchanged, so the DataSet no longer reports them as added or
          ' modified.
          dsShared.Tables("SCADEN").AcceptChanges()
        Else
          ' An existing instalment is updated only when exactly one row matches and its
          ' sc_flsaldato is "N"; with several matches or a settled row nothing changes. VB's And
          ' evaluates both sides, which works here because this branch always has at least one
          ' row.
          If CLN__STD.NTSCStr(dtrSca(0).Item("sc_flsaldato")) = "N" And dtrSca.Length = 1 Then
            dtrSca(0).Item("sc_codvalu") = CLN__STD.NTSCInt(dtrRigaPrinot("pn_codvalu"))
            dtrSca(0).Item("sc_cambio") = CLN__STD.NTSCDec(dtrRigaPrinot("pn_cambio"))
            dtrSca(0).Item("sc_darave") = CLN__STD.NTSCStr(dtrRigaPrinot("pn_darave"))
            dtrSca(0).Item("sc_importo") = IIf(dtrRigaPrinot("pn_darave").ToString = "A", _
                                              CLN__STD.NTSCDec(dtrRigaPrinot("xx_importoda")) * -1, CLN__STD.NTSCDec(dtrRigaPrinot("xx_importoda")))
            dtrSca(0).Item("sc_importoda") = CLN__STD.NTSCDec(dtrRigaPrinot("xx_importoda"))
            dtrSca(0).Item("sc_impval") = IIf(dtrRigaPrinot("pn_darave").ToString = "A", _
                                             CLN__STD.NTSCDec(dtrRigaPrinot("xx_impvalda")) * -1, CLN__STD.NTSCDec(dtrRigaPrinot("xx_impvalda")))
            dtrSca(0).Item("sc_impvalda") = CLN__STD.NTSCDec(dtrRigaPrinot("xx_impvalda"))
          End If
        End If
      Next

      Return True

    Catch Err As Exception
      ' Non modificare.
      If CLN__STD.GestErrorCallThrow() Then
        ' When GestErrorCallThrow is false, the error goes out as a remote event and the function
        ' ends without a Return, so it yields False.
        Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", _
                         CLN__STD.GestError(Err, Me, "", oApp.InfoError)))
      End If
      ' Fine non modificare
    End Try
  End Function
  ''' <summary>
  ''' Applies to each PRINOT line whose xx_flci is not a single space. The PRIANA rows with pa_riga
  ''' equal to its pn_riga must add up to pn_dare - pn_avere, must carry the same pn_darave side
  ''' when their total is nonzero, and must point back to pn_conto. The first failing line raises a
  ''' message and returns False. True means every flagged line passed, or PRINOT is empty.
  ''' </summary>
  Public Overridable Function ControllaPriana() As Boolean
    Const NomeSub As String = "ControllaPriana"
    Dim dImp As Decimal
    Dim dtrAna() As DataRow = Nothing
    Dim i, lContoCG, x As Integer
    Dim sDarave As String
    Dim sErrore As String = ""

    i = 0
    dImp = 0
    lContoCG = 0
    sDarave = ""
    x = 0
    Try
      If dsShared.Tables("PRINOT").Rows.Count = 0 Then Return True


      For x = 0 To dsShared.Tables("PRINOT").Rows.Count - 1
        ' === Se ci troviamo a una contabilizzazione riconosciuta come tale nella PRINOT
        '     e "svuotiamo" tutte le variabili indispensabili alle verifiche...
        dImp = 0
        ' dImp is reset per line, and lContoCG and sDarave are reassigned in both branches below,
        ' so no value carries over from the previous line.
        With dsShared.Tables("PRINOT").Rows(x)
          ' C.A. sul dettaglio in CG
          If .Item("xx_flci").ToString <> " " Then
            dtrAna = dsShared.Tables("PRIANA").Select("pa_riga = " & .Item("pn_riga").ToString)
            ' With no PRIANA rows, dImp and lContoCG both become 0, so the line can only pass if
            ' its net amount is zero and its pn_conto is 0.
            If dtrAna.Length = 0 Then
              dImp = 0
              lContoCG = 0
              sDarave = .Item("pn_darave").ToString
            Else
              sDarave = dtrAna(0).Item("pa_darave").ToString
              ' The amounts are summed, while lContoCG ends up with the pa_contocg of the last
              ' row; sDarave comes from the first row only.
              For i = 0 To dtrAna.Length - 1
                dImp += CLN__STD.NTSCDec(dtrAna(i).Item("pa_importo"))
                lContoCG = CLN__STD.NTSCInt(dtrAna(i).Item("pa_contocg"))
              Next
            End If
            ' VB's And binds tighter than Or, so this reads: the net differs from dImp, or (the
            ' side differs and dImp is nonzero). Example: dare 100, avere 0 and PRIANA rows of 60
            ' and 40 give dImp 100, which passes the amount test.
            If CLN__STD.NTSCDec(.Item("pn_dare")) - CLN__STD.NTSCDec(.Item("pn_avere")) <> dImp Or _
               .Item("pn_darave").ToString <> sDarave And dImp <> 0 Then
              Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128000082657238112, "Costo/ricavo non imputato totalmente in C.A. sul conto |" & _
                                                           .Item("pn_conto").ToString & "|")))
              ' The VAIARIGA_ event carries pn_riga so the receiver can move to the offending
              ' line; the account mismatch below raises only the message.
              Me.ThrowRemoteEvent(New NTSEventArgs("VAIARIGA_:" & CLN__STD.NTSCStr(.Item("pn_riga")), ""))
              Return False
            End If
            If CLN__STD.NTSCInt(.Item("pn_conto")) <> lContoCG Then
              Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128000082629598368, "Conto movim. in contabilità analitica diverso dal conto movim. in CG |" & _
                                                           .Item("pn_conto").ToString & "|")))
              Return False
            End If
          End If
        End With
      Next
      Return True
    Catch Err As Exception
      ' Non modificare.
      If CLN__STD.GestErrorCallThrow() Then
        ' As in the other checks, an error that is not rethrown makes this function return False,
        ' the same value as a failed line.
        Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", _
                         CLN__STD.GestError(Err, Me, "", oApp.InfoError)))
      End If
      ' Fine non modificare
    End Try
  End Function
  ''' <summary>
  ''' Same check as ControllaPriana but against PRIANA2. For the line's pn_riga it reads only the
  ''' rows whose pa2_rigarg is "2" when pn_dare is nonzero and "1" otherwise. Their total is negated
  ''' before comparison and the side is not compared. A zero-amount line may not have linked rows,
  ''' and a zero-amount line without them skips the account check.
  ''' </summary>
  Public Overridable Function ControllaPriana2() As Boolean
    Const NomeSub As String = "ControllaPriana2"
    Dim dImp As Decimal
    Dim dtrAna() As DataRow = Nothing
    Dim i, lContoCG, x As Integer
    Dim sDarave As String
    Dim sErrore As String = ""

    i = 0
    dImp = 0
    lContoCG = 0
    sDarave = ""
    x = 0
    Try
      If dsShared.Tables("PRINOT").Rows.Count = 0 Then Return True


      For x = 0 To dsShared.Tables("PRINOT").Rows.Count - 1
        ' === Se ci troviamo a una contabilizzazione riconosciuta come tale nella PRINOT
        '     e "svuotiamo" tutte le variabili indispensabili alle verifiche...
        dImp = 0
        With dsShared.Tables("PRINOT").Rows(x)
          ' C.A.
          If .Item("xx_flci").ToString <> " " Then
            ' Example: pn_dare 100 selects pa2_rigarg 2, while pn_dare 0 with pn_avere 50 selects
            ' pa2_rigarg 1.
            dtrAna = dsShared.Tables("PRIANA2").Select("pa2_riga = " & .Item("pn_riga").ToString & " AND pa2_rigarg = " & IIf(CLN__STD.NTSCDec(.Item("pn_dare")) <> 0, "2", "1").ToString)
            If dtrAna.Length = 0 Then
              dImp = 0
              lContoCG = 0
              sDarave = .Item("pn_darave").ToString
            Else
              ' === 03/11/2010
              If CLN__STD.NTSCDec(.Item("pn_dare")) = 0 And CLN__STD.NTSCDec(.Item("pn_avere")) = 0 Then
                ' Reached only when linked rows exist, so a line with DARE and AVERE both at zero
                ' fails here before any amount check; unlike the later failures, no VAIARIGA_
                ' event is sent.
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130688377585785394, "Attenzione: quando l'importo DARE e AVERE in CG sono uguali a 0, a quella riga non devono essere presenti righe di C.A. collegate")))
                Return False
              End If
              ' === Fine modifica
              sDarave = dtrAna(0).Item("pa2_darave").ToString
              ' As in ControllaPriana, the amounts are summed and lContoCG keeps the last row's
              ' pa2_contocg.
              For i = 0 To dtrAna.Length - 1
                dImp += CLN__STD.NTSCDec(dtrAna(i).Item("pa2_importo"))
                lContoCG = CLN__STD.NTSCInt(dtrAna(i).Item("pa2_contocg"))
              Next
            End If
            ' Se una riga in CG non è movimentata nella CA il suo valore è di default 2
            '     per assicurarsi la lettura di una rigarg.

            ' === 07/10/2010 
            ' Devo gestire diversamente l'importo utilizzato per la quadratura: "dImp": se è negativo from Cost to Ricav o 
            '    viceversa, per cui negativo in Dare, positivo in Avere o viceversa, non può essere verificato con i controlli
            '    standard. Imposto la variabile "dImp" come negativa.
            dImp = dImp * -1
            ' Worked case: pn_avere 50 with linked rows summing 50 gives dImp -50 after negation,
            ' and 0 - 50 = -50 passes; pn_dare 100 needs linked rows summing -100. A nonzero line
            ' with no linked rows has dImp 0 and fails here.
            If CLN__STD.NTSCDec(.Item("pn_dare")) - CLN__STD.NTSCDec(.Item("pn_avere")) <> dImp Then
              Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129230733496992187, "Costo/ricavo non imputato totalmente in C.A. sul conto |" & _
                                                           .Item("pn_conto").ToString & "|")))
              ' Piazzo il focus sulla prima riga di CG dove ho del C.A: oppure la prima riga di CG (prioritario nella previsione
              '    Enhacement Silkroad 41383)
              Me.ThrowRemoteEvent(New NTSEventArgs("VAIARIGA_:" & CLN__STD.NTSCStr(.Item("pn_riga")), ""))
              Return False
            End If

            ' === 31/08/2011 A seguito dell'Enh. 87504 "Rimozione vincolo sulle righe CA per movimenti a 0"
            ' === Eccezione per l'enhacement Prot. 6651 - Associazione CG <--> CA - Rimuovere il vincolo su CA per le righe a 0 €
            If CLN__STD.NTSCDec(.Item("pn_dare")) = 0 And CLN__STD.NTSCDec(.Item("pn_avere")) = 0 And lContoCG = 0 Then
              ' === Se le due condizioni sono vere la riga a 0 non è associata ad alcun conto..
            Else
              ' Zero-amount lines with linked rows have already returned False, so the case
              ' skipped above is a zero-amount line with no PRIANA2 rows; every other line must
              ' have lContoCG equal to pn_conto.
              If CLN__STD.NTSCInt(.Item("pn_conto")) <> lContoCG Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129230733523476562, "Conto di collegamento in CA diverso dal conto movimentato in CG |" & _
                                                             .Item("pn_conto").ToString & "|" & vbCrLf & _
                                                             "(oppure dopo aver compilato i dati di CA è stato spostato l'importo da DARE ad AVERE - o viceversa - in CG)." & vbCrLf & _
                                                             "Reinserire i dati relativi alla CA")))
                Return False
              End If
            End If
          End If
        End With
      Next
      Return True
    Catch Err As Exception
      ' Non modificare.
      If CLN__STD.GestErrorCallThrow() Then
        Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", _
                         CLN__STD.GestError(Err, Me, "", oApp.InfoError)))
      End If
      ' Fine non modificare
    End Try
  End Function
  ''' <summary>
  ''' Returns True when saving must be blocked and False when it may continue, the opposite sense of
  ''' the other checks here. It blocks when strDatreg is later than the activation key's DataScad.
  ''' It also blocks when the key is a demo one (Demo = "S") and the PRINOT count from
  ''' GetPrinotNRecord exceeds 1200.
  ''' </summary>
  Public Overridable Function CheckExpireDate() As Boolean
    Const NomeSub As String = "CheckExpireDate"
    Dim lRecs As Integer = 0
    Try
      ' La data di scadenza della chiave di attivazione è scaduta...
      If CLN__STD.NTSCDate(strDatreg) > CLN__STD.NTSCDate(oApp.ActKey.DataScad) Then
        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759032932994000, _
                                            "La data della registrazione, che si cerca di salvare, (|" & _
                                            CLN__STD.NTSCDate(strDatreg).ToShortDateString & "|" & _
                                            ") è succesiva alla data di scadenza della chiave di attivazione del programma (|" & _
                                            CLN__STD.NTSCDate(oApp.ActKey.DataScad).ToShortDateString & _
                                            "|)." & ControlChars.CrLf & ControlChars.CrLf & _
                                            "Impossibile proseguire.")))
        Return True
      End If
      If oApp.ActKey.Demo = "S" Then
        lRecs = oCldPrin.GetPrinotNRecord()
        ' The test is strictly greater than, so with exactly 1200 records saving is not blocked.
        If lRecs > 1200 Then
          Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128000086982056896, _
                                            "Questa è una versione dimostrativa del prodotto pertanto non consente di inserire oltre i 1200 movimenti contabili: " & _
                                            "attualmente sono presenti |" & CType(lRecs, String) & "| movimenti." & _
                                            ControlChars.CrLf & ControlChars.CrLf & _
                                            "Impossibile proseguire.")))
          Return True
        End If
      End If
      Return False

    Catch Err As Exception
      ' Non modificare.
      If CLN__STD.GestErrorCallThrow() Then
        ' An error reported as a remote event makes this function return False, which in its own
        ' sense means not blocked.
        Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", _
                         CLN__STD.GestError(Err, Me, "", oApp.InfoError)))
      End If
      ' Fine non modificare
    End Try
  End Function
  ''' <summary>
  ''' When strGestPunto is "NO", True is returned without any check. Otherwise, each PRINOT line
  ''' with pn_riga &gt; 0, a nonzero pn_conto and pn_codstsa = 0 has its account read from ANAGRA.
  ''' Its an_stseimp then decides whether the missing code is an error: mode "AS" rejects 1 or 3,
  ''' "PA" rejects 2 or 3, and "SI" rejects 1, 2 or 3. The first rejected line raises a message
  ''' naming xx_conto, pn_conto and xx_importoda, and the function returns False.
  ''' </summary>
  Public Overridable Function TestPreSalvaStudi() As Boolean
    Const NomeSub As String = "TestPreSalvaStudi"
    Dim dtrAna() As DataRow = Nothing
    Dim dttRec As New DataTable
    Dim i As Integer = 0
    Dim bFound As Boolean = False

    Try
      If strGestPunto = "NO" Then
        Return True
      End If
      dtrAna = dsShared.Tables("PRINOT").Select("pn_riga > 0 AND pn_codstsa = 0 and pn_conto <> 0")

      For i = 0 To dtrAna.Length - 1
        oCldPrin.ValCodiceDb(dtrAna(i).Item("pn_conto").ToString, strDittaCorrente, "ANAGRA", "N", "", dttRec)
        ' Any mode other than AS, PA or SI leaves bFound False, so such lines never fail. bFound
        ' is not reset between lines; it only turns True right before the function returns.
        Select Case strGestPunto
          Case "AS"
            If CLN__STD.NTSCInt(dttRec.Rows(0).Item("an_stseimp")) = 1 Or CLN__STD.NTSCInt(dttRec.Rows(0).Item("an_stseimp")) = 3 Then
              bFound = True
            End If

          Case "PA"
            If CLN__STD.NTSCInt(dttRec.Rows(0).Item("an_stseimp")) = 2 Or CLN__STD.NTSCInt(dttRec.Rows(0).Item("an_stseimp")) = 3 Then
              bFound = True
            End If

          Case "SI"
            If CLN__STD.NTSCInt(dttRec.Rows(0).Item("an_stseimp")) = 1 Or CLN__STD.NTSCInt(dttRec.Rows(0).Item("an_stseimp")) = 2 Or _
                CLN__STD.NTSCInt(dttRec.Rows(0).Item("an_stseimp")) = 3 Then
              bFound = True
            End If
        End Select
        If bFound Then
          Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128004944989703760, "Sul conto '|" & dtrAna(i).Item("xx_conto").ToString & "|' (|" & dtrAna(i).Item("pn_conto").ToString & "|) di importo |" & dtrAna(i).Item("xx_importoda").ToString & "| non è stato indicato il codice punto attività!")))
          Return False
        End If
      Next
      Return True
    Catch Err As Exception
      ' Non modificare.
      If CLN__STD.GestErrorCallThrow() Then
        ' Without a rethrow, the function returns False, the same value as a rejected line.
        Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", _
                         CLN__STD.GestError(Err, Me, "", oApp.InfoError)))
      End If
      ' Fine non modificare
    End Try
  End Function
#End Region

End Class
