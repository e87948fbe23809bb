Imports SytaVan.CLN__STD
Imports System.Windows.Forms

Partial Public Class CLECGPRIN
  Inherits CLE__BASN

#Region " Convertito "

  '-- Gestione del salvataggio della registrazione
  '-- FINE Gestione del salvataggio della registrazione

  '-- Gestione del salvataggio della registrazione Professionista
  '-- Fine Gestione del salvataggio della registrazione Professionista

  '-- Verifica di doppio numero documento FIND_PRIME_DOCUMENTO_CONTABILE
  '-- Fine Verifica di doppio numero documento

  '-- Verifica partite
  '-- Fine Verifica partite

  '-- Gestione della Valuta
  '-- Fine Gestione della Valuta

#End Region

#Region " ReadOnly Properties "


#End Region

#Region " Business Events "

  ''' <summary>
  ''' Verifica il conto cliente/fornitore e valorizza le variabili strContoCF, strPartiteCF,
  ''' strScadenCF, strTipsogContoCf e lContoCF
  ''' </summary>
  ''' <param name="strConto">Codice conto di ingresso</param>
  ''' <param name="strDesconto">Restituisce la descrizione del conto</param>
  ''' <param name="strNoteConto">Note riportate su conto cliente/fornitore dell'anagrafica</param>
  ''' <param name="nCodPaga">Restituisce codice pagamento</param>
  ''' <param name="nCodbanc">Restituisce codice banca</param>
  Public Overridable Function edConto_Validated(ByVal strConto As String, _
                                                ByRef strDesconto As String, _
                                                ByRef strNoteConto As String, _
                                                ByRef nCodpaga As Integer, _
                                                ByRef nCodbanc As Integer) As Boolean

    Dim nConto As Integer = 0
    Dim dttCliFor As New DataTable
    Dim dttScad As New DataTable
    Dim strErrMsg As String = ""
    Dim strMsg As String = ""
    Dim strParamsVC As String = ""
    Dim i As Integer = 0
    Dim Drs() As DataRow = Nothing
    Dim bContoNuovo As Boolean = False

    Try

      Dim pKey As Object = Nothing

      Dim Params As New ArrayList(New Object() {strConto, _
                                                strDesconto, _
                                                strNoteConto, _
                                                nCodpaga, _
                                                nCodbanc})


      ' When a custom class handles the event, its results are copied back from Params and the
      ' rest is skipped. Indexes 1 to 4 must stay aligned with the ByRef parameters in the array
      ' above.
      If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod(), Params, pKey) Then
        strDesconto = CLN__STD.NTSCStr(Params.Item(1))
        strNoteConto = CLN__STD.NTSCStr(Params.Item(2))
        nCodpaga = CLN__STD.NTSCInt(Params.Item(3))
        nCodbanc = CLN__STD.NTSCInt(Params.Item(4))
        Return CBool(pKey)
      End If

      ' Only the two texts are reset. On an early False, nCodpaga and nCodbanc keep the values the
      ' caller passed in.
      strDesconto = ""
      strNoteConto = ""

      '-- Se il codice conto è vuoto
      If NTSCInt(strConto) = 0 Then
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127985512124531250, _
                                        "Conto obbligatorio : ripetere")))
        Return False
      End If

      '-- Se il codice conto è inserito
      nConto = NTSCInt(strConto)

      '-- Verifica la Validità, l'Esistenza e, solo per il cliente che inserirà
      '   la registrazione, l'Abilitazione del conto 
      If Not oCldPrin.ValContoCG(strDittaCorrente, strConto, _
                           NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_mastrod")), _
                           dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_propobb").ToString, _
                           dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_tcd").ToString, _
                           nValuta, _
                           strMsg) Then
        ' Validation uses row nCsrigaCF of CAUCSET, so that index must exist in the shared
        ' dataset.
        ThrowRemoteEvent(New NTSEventArgs("", strMsg))
        Return False
      End If
      '-- Fine Verifica la Validità, l'Esistenza e, solo per il cliente che inserirà
      '   la registrazione, l'Abilitazione del conto 

      If strMsg <> "" Then
        Dim rpMsg As New NTSEventArgs("MSG_YESNO", strMsg)
        ThrowRemoteEvent(rpMsg)

        If rpMsg.RetValue = "NO" Then
          Return False
        End If
      End If

      '-- Se ha effettivamente cambiato conto 
      If lContoCF <> nConto Then bContoNuovo = True
      ' The new account is stored before the later checks. If one of them returns False, lContoCF
      ' keeps the rejected account, and validating it again does not count as a change.
      lContoCF = nConto

      '-- Legge il conto selezionato 
      oCldPrin.ValCodiceDb(lContoCF.ToString, strDittaCorrente, "ANAGRA", "N", "", dttCliFor, "", "", "")

      '-- Verifica delle date 
      If (NTSCDate(strDatreg) < NTSCDate(dttCliFor.Rows(0).Item("an_datini")) _
          Or NTSCDate(strDatreg) > NTSCDate(dttCliFor.Rows(0).Item("an_datfin"))) _
          And NTSCDate(dttCliFor.Rows(0).Item("an_datfin")) <> CType(IntSetDate("01/01/1900"), Date) Then

        ThrowRemoteEvent(New NTSEventArgs("", oApp.tr(Me, 127985540431562500, "Il conto selezionato può essere " & _
                                                                              "utilizzato solo nelle registrazioni " & _
                                                                              "comprese tra il " & _
                                                                               "|" & NTSCDate(dttCliFor.Rows(0).Item("an_datini")).ToShortDateString & _
                                                                              "| ed il " & _
                                                                              "|" & NTSCDate(dttCliFor.Rows(0).Item("an_datfin")).ToShortDateString & _
                                                                              "|")))
        Return False
      End If


      With dttCliFor.Rows(0)

        '-- Se sto inserendo una nuova registrazione 
        If bNew And NTSCStr(.Item("an_tipo")) <> "S" And NTSCStr(.Item("an_blocco")) = "B" Then

          '-- Se è attiva la segnalazione dei clienti/fornitori bloccati 
          '   nella nuova registrazione informa l'utente 
          If CBool(oCldPrin.GetSettingBus("BSCGPRIN", "OPZIONI", ".", "SegnalaCreazDocumCliFornBloccati", "0", " ", "0")) Then

            ThrowRemoteEvent(New NTSEventArgs("", oApp.tr(Me, 130818698366980226, _
                                                          "Il " & _
                                                          "|" & IIf(NTSCStr(.Item("an_tipo")) = "C", "Cliente", "Fornitore").ToString & _
                                                          "| selezionat" & _
                                                          "orisulta con 'Blocco Fisso'." & ControlChars.NewLine & _
                                                          "Procedere con lo sblocco, in Anagrafica Clienti/Fornitori, o selezionarne un altro.")))

            Return False
          End If

        End If

      End With


      '-- Se non è un cliente con dati singoli 
      If dttCliFor.Rows(0).Item("an_tipo").ToString <> "S" Then
        '-- Dati Anagrafici ridefiniti 
        strContoCF = dttCliFor.Rows(0).Item("an_descr1").ToString
        strDesconto = dttCliFor.Rows(0).Item("an_descr1").ToString & " " & _
                  dttCliFor.Rows(0).Item("an_descr2").ToString & " - " & _
                         dttCliFor.Rows(0).Item("an_indir").ToString & " - " & _
                         dttCliFor.Rows(0).Item("an_cap").ToString & " " & _
                         dttCliFor.Rows(0).Item("an_citta").ToString & " " & _
                         dttCliFor.Rows(0).Item("an_prov").ToString & " - " & _
                         dttCliFor.Rows(0).Item("an_pariva").ToString & " - " & _
                         dttCliFor.Rows(0).Item("an_codfis").ToString

      Else
        strDesconto = dttCliFor.Rows(0).Item("an_descr1").ToString
      End If

      strPartiteCF = dttCliFor.Rows(0).Item("an_partite").ToString
      strScadenCF = dttCliFor.Rows(0).Item("an_scaden").ToString

      'Se la gestione scadenze è attiva provo ad aggiungere una scadenza
      If strScadenCF = "S" Then
        AggiungiScad(lContoCF, nAnnpar, strAlfpar, lNumpar)
      End If

      '-- Valorizza codice pagamento e codice banca 
      nCodpaga = NTSCInt(dttCliFor.Rows(0).Item("an_codpag"))
      nCodbanc = NTSCInt(dttCliFor.Rows(0).Item("an_codbanc"))

      '-- Se la valuta è impostata sul c/f
      If NTSCInt(dttCliFor.Rows(0).Item("an_valuta")) <> 0 Then
        '-- Se è diversa da quella di registrazione 
        If nValuta <> NTSCInt(dttCliFor.Rows(0).Item("an_valuta")) Then
          '-- Chiede conferma all'utente 
          Dim rpMsg As New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 127985543523125000, _
                                                          "Conto " & _
                                                          "|" & lContoCF.ToString & _
                                                          "|" & _
                                                          " con codice valuta " & _
                                                          "|" & dttCliFor.Rows(0).Item("an_valuta").ToString & _
                                                          "|" & _
                                                          " diverso da cod. " & _
                                                          "valuta registrazione : confermi ugualmente ?"))
          ThrowRemoteEvent(rpMsg)

          If rpMsg.RetValue = "NO" Then
            Return False
          End If

        End If

      End If

      '-- Tipo soggetto iva del conto
      strTipsogContoCf = dttCliFor.Rows(0).Item("an_tpsogiva").ToString

      '-- Note del conto 
      strNoteConto = ""
      If dttCliFor.Rows(0).Item("an_tipo").ToString <> "S" Then
        strNoteConto = NTSCStr(dttCliFor.Rows(0).Item("an_note2"))
      End If

      '-- Svuoto le variabili dell'iva differita 
      strIvadifDatregr = ""
      lIvadifNumregr = 0
      lIvadifRigaregr = 0

      '-- Inzializzo i codici iva della fattura di liquidazione 
      For i = 0 To 10
        nCodIvaOk(i) = 0
      Next
      '-- Fine inzializzo i codici iva della fattura di liquidazione 

      If bProfessionista And bContoNuovo And Not bInApri Then
        'Cancella le righe
        Drs = dsShared.Tables("PRINCPAG").Select("rxp_datregr = " & CDataSQL(strDatreg) & _
                                                  " AND rxp_numregr = " & lNumeroReg.ToString & _
                                                  " AND rxp_rigaregr = 1")
        For i = 0 To Drs.Length - 1
          Drs(i).Delete()
        Next

        Drs = dsShared.Tables("PRFATT").Select("rx_datreg = " & CDataSQL(strDatreg) & _
                                               " AND rx_numreg = " & lNumeroReg.ToString & _
                                               " AND rx_rigareg = 1")
        For i = 0 To Drs.Length - 1
          Drs(i).Delete()
        Next

      End If

      '-- Verifica di doppio numero documento 
      '   sul cliente prima che sia la data documento ad essere impostata 
      If (bControllaNumdoc Or nVerDocIva <> 0) And lContoCF <> 0 And _
          lNumdoc <> 0 And bNew And strDatdoc.Trim <> "" Then

        If Not oCldPrin.ControllaNumdoc(strDittaCorrente, strDatreg, lNumeroReg, bControllaNumdoc, lContoCF, _
                                        lNumdoc, strAlfDoc, strDatdoc, strAlfpro1, nNumpro1, nVerDocIva, _
                                        strParamsVC) Then
          ThrowRemoteEvent(New NTSEventArgs("", strParamsVC))
        End If

      End If

      '-- Verifica la presenza di Note di accredito non saldate o Acconti 
      If bRegistrazIva And bContoNuovo And lContoCF <> 0 And bNew And Not bInApri Then

        If strScadenCF = "S" Then

          If (strTipoContoCf = "C" And strSegnoContoCf = "D") _
             Or (strTipoContoCf = "F" And strSegnoContoCf = "A") Then

            '-- Compensa con scadenze Inc/Pag Anticipati o Acconti 
            '   ... se ci sono scadenze da compensare
            If CheckAccontiNoteAccred(lContoCF, strSegnoContoCf, dttScad) Then

              strParamsVC = oApp.Tr(Me, 129198610980810547, _
                               "Per il cliente/fornitore indicato sono presenti scadenze di Acconti " & _
                               "e/o Note di accredito non saldate." & ControlChars.NewLine & _
                               "E' possibile utilizzare la voce di menu (dopo aver redatto la registrazione " & _
                               "e prima di calcolare le eventuali scadenze)" & ControlChars.NewLine & _
                               "documento -> compensa con inc/pag anticipati e/o acconti " & ControlChars.NewLine & _
                               "Per aggiungere in automatico le righe di compensazione. " & ControlChars.NewLine & _
                               ControlChars.NewLine & _
                               "Scadenza - partita - importo")


              For Each rsScad As DataRow In dttScad.Rows
                strParamsVC &= ControlChars.NewLine & _
                          NTSCDate(rsScad("sc_datsca")).ToShortDateString & _
                          " - " & _
                          rsScad("sc_annpar").ToString & "/" & rsScad("sc_alfpar").ToString & _
                          "/" & rsScad("sc_numpar").ToString & "/" & rsScad("sc_numrata").ToString & " - " & _
                          Math.Abs(NTSCDec(rsScad("sc_importo"))).ToString(oApp.FormatImporti)
              Next

              ' The due dates table is emptied after building the message. Finally clears it again
              ' on every exit path.
              dttScad.Clear()

              ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", strParamsVC))

            End If

          End If

        End If

      End If


      '-- Flag di gestione modifiche salvataggio registrazione 
      If Not bInApri Then
        bPrinHasChanges = True
      End If

      Return True

    Catch ex As Exception
      '----------------------------------------------------------------
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      '----------------------------------------------------------------
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    Finally
      ' This runs even after an early Return. If an exception is reported and not rethrown, the
      ' function returns False by default.
      dttCliFor.Clear()
      dttScad.Clear()
    End Try

  End Function

  ''' <summary>
  ''' Valorizza variabile dTotDoc
  ''' </summary>
  ''' <param name="dTotaledoc">Totale documento nella valuta di registrazione</param>
  Public Overridable Function edTotdoc_Validated(ByVal dTotaledoc As Decimal) As Boolean

    Try

      dTotDoc = dTotaledoc

      '-- Svuoto variabili dell'iva differita 
      strIvadifDatregr = ""
      lIvadifNumregr = 0
      lIvadifRigaregr = 0

      '-- Inzializzo i codici iva della fattura di liquidazione 
      For i As Integer = 0 To 10
        nCodIvaOk(i) = 0
      Next
      '-- Fine inzializzo i codici iva della fattura di liquidazione 

      '-- Flag di gestione modifiche salvataggio registrazione 
      If Not bInApri Then
        bPrinHasChanges = True
      End If

      Return True

    Catch ex As Exception
      '----------------------------------------------------------------
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      '----------------------------------------------------------------
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try

  End Function

  ''' <summary>
  ''' Valorizza variabile dTotdocval
  ''' </summary>
  ''' <param name="dTotaledocv">Totale documento nella valuta di conto</param>
  Public Overridable Function edTotdocv_Validated(ByVal dTotaledocv As Decimal) As Boolean
    Dim dTotdocConv As Decimal = 0

    Try

      dTotdocval = dTotaledocv

      ' A zero total skips conversion and sends no event. Otherwise the amount is converted with
      ' the document date and dCambio, and the result is sent as "TOTDOCNEW:" followed by the
      ' value, formatted with the current culture.
      If dTotdocval <> 0 Then
        dTotdocConv = oCldPrin.ConvImpValuta(strDittaCorrente, _
                                     False, dTotaledocv, _
                                     nValuta, _
                                     NTSCDate(strDatdoc), _
                                     dCambio, _
                                     False)

        ThrowRemoteEvent(New NTSEventArgs("TOTDOCNEW:" & dTotdocConv.ToString, ""))
      End If

      '-- Svuoto variabili dell'iva differita 
      strIvadifDatregr = ""
      lIvadifNumregr = 0
      lIvadifRigaregr = 0

      '-- Inzializzo i codici iva della fattura di liquidazione 
      For i As Integer = 0 To 10
        nCodIvaOk(i) = 0
      Next
      '-- Fine inzializzo i codici iva della fattura di liquidazione 

      '-- Flag di gestione modifiche salvataggio registrazione 
      If Not bInApri Then
        bPrinHasChanges = True
      End If

      Return True

    Catch ex As Exception
      '----------------------------------------------------------------
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      '----------------------------------------------------------------
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try

  End Function

  ''' <summary>
  ''' Valorizza variabile strAlfpar
  ''' e in caso di verifica necessaria aggiunge scadenza
  ''' </summary>
  Public Overridable Function edAlfapar_Validated(ByVal strAlfaPartita As String) As Boolean

    Try

      strAlfpar = strAlfaPartita

      ' The letters are not validated. Any value, including empty, is stored and used for the due
      ' date.
      If strScadenCF = "S" And lContoCF <> 0 Then
        AggiungiScad(lContoCF, nAnnpar, strAlfpar, lNumpar)
      End If

      '-- Flag di gestione modifiche salvataggio registrazione 
      If Not bInApri Then
        bPrinHasChanges = True
      End If

      Return True

    Catch ex As Exception
      '----------------------------------------------------------------
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      '----------------------------------------------------------------
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try

  End Function

  ''' <summary>
  ''' Valorizza variabile lNumpar
  ''' e in caso di verifica necessaria aggiunge scadenza
  ''' </summary>
  Public Overridable Function edNumpar_Validated(ByVal nNumPartita As Integer) As Boolean

    Try

      '-- Test sul valore inserito 
      If nNumPartita < 0 Then
        '-- Numero partita errato 
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759031627036000, _
                         "Il numero partita deve essere un numero positivo")))
        Return False
      ElseIf nNumPartita = 0 Then
        '-- Numero partita a zero 
        '  Solo un "Warning" (non NTSInformation) 
        '-- Disabilitazione del messaggio 
        If Not CBool(oCldPrin.GetSettingBus("BSCGPRIN", "OPZIONI", ".", "DisabilitaTestNumparZero", "0", " ", "0")) Then
          ' Abilitazione
          ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127988038332138534, _
                           "Il numero partita dovrebbe essere maggiore di 0 ...")))
        End If
      End If
      '-- Fine Test sul valore inserito 

      lNumpar = nNumPartita

      ' Every change to year, letters or number of the item asks for a due date again, but only
      ' when the account manages due dates and is set.
      If strScadenCF = "S" And lContoCF <> 0 Then
        AggiungiScad(lContoCF, nAnnpar, strAlfpar, lNumpar)
      End If

      '-- Flag di gestione modifiche salvataggio registrazione 
      If Not bInApri Then
        bPrinHasChanges = True
      End If

      Return True

    Catch ex As Exception
      '----------------------------------------------------------------
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      '----------------------------------------------------------------
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try

  End Function

  ''' <summary>
  ''' Valorizza variabile nAnnpar
  ''' e in caso di verifica necessaria aggiunge scadenza
  ''' </summary>
  Public Overridable Function edAnnpar_Validated(ByVal nAnnoPartita As Integer) As Boolean

    Try

      ' During opening the year is neither validated nor stored in nAnnpar.
      If bInApri Then Return True

      '-- Test sul valore inserito 
      If nAnnoPartita < 1900 Or nAnnoPartita > 2099 Then
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127988036467607284, _
                                          "L'anno partita deve essere un numero comp" & _
                                          "reso tra 1900 e 2099")))
        Return False
      End If
      '-- Fine Test sul valore inserito 

      nAnnpar = nAnnoPartita

      If strScadenCF = "S" And lContoCF <> 0 Then
        AggiungiScad(lContoCF, nAnnpar, strAlfpar, lNumpar)
      End If

      '-- Flag di gestione modifiche salvataggio registrazione 
      If Not bInApri Then
        bPrinHasChanges = True
      End If

      Return True

    Catch ex As Exception
      '----------------------------------------------------------------
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      '----------------------------------------------------------------
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try

  End Function

#End Region

End Class
