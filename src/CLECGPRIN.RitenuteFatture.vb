Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.Common
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports SytaVan.CLN__STR
Imports SytaVan.CLE__APP
Imports SytaVan.CLDGEN.CLDReport

Partial Public Class CLECGPRIN
  Inherits CLE__BASN

  '-- Data Access Object

  'DataSet condiviso (dichiarare questo oggetto qualora servisse un ds condiviso su più componenti)

  'Data registrazione in formato 'stringa'

  'Numero registrazione

  'Conto che rappresenta il raggruppamento di modulo esterno acquistato dalla ditta

  '-------------------------------------------------------------
  '-- RITENUTE
  '-------------------------------------------------------------
  'Flag che idica se sono presenti delle ritenute collegate agli sconti (TRUE = Ci sono righe che hanno sconti collegate a delle ritenute)
  '(in questo modo se non ce ne sono evito di eseguire tutta la procedura)

  'Totale documento che rappresenta la base di calcolo
  '(+ sconti applicati a pie fattura)

  'Flag che segnala se è selezionata la registrazione da Contabilità ivata

  'Flag che se = 1, mi indica che il corrispettivo è in contabilità
  'fornitori e che quindi quando mi farò ripartire il monitor lui non
  'dovrà cercare il progressivo della contabilità IVA poichè non esiste

  '-------------------------------------------------------------
  'Questi dati provengono da una funzione realizzata all'interno
  '(CheckRitenuteIva)


  '***TOTALI RITENUTE***
  '-------------------------------------------------------------
  '-- RITENUTE
  '-------------------------------------------------------------


  ''' <summary>
  ''' Creates or links the withholding row for an invoice entry and fills in the withholding,
  ''' social-security and payee-contribution totals. It only acts when withholdings are flagged, the
  ''' amount is nonzero and the movement is not a balance.
  ''' </summary>
  Public Overridable Sub RitenuteFatture(ByVal lTipmovr As Integer, ByVal lConto As Integer, ByVal strDesconto As String, ByVal dImporto As Decimal, ByVal strSegnoClifor As String, ByRef dtrRow As System.Data.DataRow)
    Dim i As Integer, bInsRitenuta As Boolean, lCodClifor As Integer
    Dim dIva As Decimal
    Dim adoRitenuta() As DataRow, AdoAppoggio As New System.Data.DataTable
    Dim lProgrRitenuta As Integer
    Dim e As NTSEventArgs
    Dim bNotaModificata As Boolean, bInsertNotaProgr As Boolean, lProgrNotaAss As Integer
    Dim dttNotaAss As New System.Data.DataTable

    Try
      '--se il flag relativo alla presenza di ritenute collegate a certe righe è disattivato
      '   A) vuol dire che non ci sono sconti ed è inutile continuare
      '   B) vuol dire che non ci sono rit/percip associati a determinate causali ed è inutile continuare
      If bRitenute = False Then
        Exit Sub
      End If
      '-- se l'importo è 0 non eseguo l'algoritmo di inserimento ritenute/percipienti
      If dImporto = 0 Then
        Exit Sub
      End If
      '--se il tipo movimento è uguale a 0 , 2 , 4 non continuo perchè vuol dire che è un SALDO
      If lTipmovr = 0 Or lTipmovr = 2 Or lTipmovr = 4 Then
        Exit Sub
      End If
      If strTipoDocIva <> "1" And strTipoDocIva <> "2" Then
        'Gestione ritenute: Se la causale selezionata non possiede un tipo documento IVA 1-2 non consento l'uso delle ritenute!
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128152220421901510, "La causale selezionata non possiede un tipo documento IVA che permette la gestione delle fatture con ritenuta. Correggere la causale impostando tale campo con 'Fattura/storno +' o 'Nota accredito/storno -'")))
        Exit Sub
      End If
      '-- Se TIPMOVR = 5 ci troviamo su uno stralcio totale o parziale delle partite
      '   In questo caso anzichè visualizzare tutti i totali delle partite,
      '   visualizzo le partite che compongono lo stralcio selezionato
      '   In questo caso il conto è = 0 perchè è ignorato in fase di riferimento
      If lTipmovr = 5 And dsShared.Tables("MOVIVA").Rows.Count > 0 Then
        RitenutePag(lConto, strDesconto, lTipmovr, 1, dImporto, strSegnoClifor, False, dtrRow, True, False)
        Exit Sub
      End If

      ' With no account the method changes nothing, not even the three totals.
      If lConto > 0 Then
        '-- calcolo il totale del'iva......
        For i = 0 To dsShared.Tables("MOVIVA").Rows.Count - 1
          ' The VAT is the sum of all MOVIVA amounts. For example, rows of 22.00 and 4.40 give
          ' dIva = 26.40.
          dIva += NTSCDec(dsShared.Tables("MOVIVA").Rows(i).Item("mi_importo"))
        Next
        ' Se l'operazione è la registrazione di un corrispettivo dal monitor 
        ' ( NRegiva2 <> 0 ) allora l'iva deve essere messa a 0
        If nRegiva2 <> 0 Then
          dIva = 0
        End If
        bNotaModificata = True
        ' Repeats the payee lookup until a code is found. If the user declines to create the
        ' payee, the method ends with no withholding row and the totals unchanged.
        Do
          '-- Verifico se il conto selezionato è presente nelle anagrafiche fornitori di rif.
          If lModuliExAbilitatiDitt And 512 Then
            lCodClifor = oCldPrin.RitenuteGetCodPercipiente(strDittaCorrente, True, lConto, AdoAppoggio)
          Else
            lCodClifor = oCldPrin.RitenuteGetCodPercipiente(strDittaCorrente, False, lConto, AdoAppoggio)
          End If
          If lCodClifor <> 0 Then Exit Do
          e = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128152240140196841, "Gestione ritenute/percipienti: " & vbCrLf & "Non è stato trovato nessun percipiente nella rispettiva anagrafica con codice fornitore uguale a quello impostato." & vbCrLf & "Impossibile aprire la schermata per l'inserimento dei dati relativi alla ritenuta." & vbCrLf & "Si desidera inserire il nuovo percipiente?"))
          ThrowRemoteEvent(e)
          If e.RetValue <> "YES" Then
            Exit Sub
          End If
          ThrowRemoteEvent(New NTSEventArgs("VISPEANPE:", lConto.ToString))
        Loop

        '-- VERIFICA SE ESISTE GIA' LA RITENUTA/PERCIPIENTE
        '--------------------------------------------------------------
        '-- (In questo modo otteniamo la RK della ritenuta)
        '--------------------------------------------------------------
        adoRitenuta = dsShared.Tables("RITENUT").Select( _
              "rt_datreg = " & CDataSQL(strDatreg) & " AND rt_numreg = " & lNumeroReg.ToString & " AND rt_rigareg = 1")
        ' Only row 1 of this registration date and number is looked at. A row for another payee is
        ' dropped and a new one is added. A row for the same payee is kept as a modification.
        If adoRitenuta.Length = 0 Then
          bInsertNotaProgr = False
        Else
          If lCodClifor <> NTSCInt(adoRitenuta(0).Item("rt_conto")) Then
            bInsertNotaProgr = False
            adoRitenuta(0).Delete()
          Else
            '-- OPERAZIONE DI MODIFICA
            bInsRitenuta = False
            bInsertNotaProgr = True
          End If
        End If

        ' AcceptChanges commits the Delete above, so a replaced row leaves the table for good and
        ' the Rows.Count - 1 lookups below never land on it.
        dsShared.Tables("RITENUT").AcceptChanges()

        '-- OPERAZIONE DI AGGIUNTA
        If Not bInsertNotaProgr Then
          bInsRitenuta = True

          '-- Svuoto la tabella dei saldi (quando cancello un pagamento dovrei
          '   cancellare il saldo sospeso e rimettere il totale della partita)
          For i = 0 To dsShared.Tables.Count - 1
            If dsShared.Tables(i).TableName = "SALDI" Then
              dsShared.Tables(i).Clear()
              ' SALDI is removed so GetSaldiNotule fills it from scratch. The Rows.Count check
              ' below relies on that call adding the table back.
              dsShared.Tables.Remove("SALDI")
              Exit For
            End If
          Next

          '-- REPERISCO I DATI DALL'ULTIMA FATTURA INSERITA (SE ESISTE)
          oCldPrin.GetSaldiNotule(strDittaCorrente, lCodClifor, dsShared)

          If dsShared.Tables("SALDI").Rows.Count > 0 Then
            e = New NTSEventArgs("VISSELRIT:", dImporto.ToString & "|" & lConto.ToString & "|" & strDesconto)
            ThrowRemoteEvent(e)
            If e.RetValue <> "" Then
              ' The fourth pipe-separated field of the reply is the progressive of the note to
              ' link. An empty reply leaves it 0, so a new withholding is numbered instead.
              lProgrNotaAss = NTSCInt(e.RetValue.Split(Chr(124))(3))
            End If
          Else
            lProgrNotaAss = 0
          End If

          If lProgrNotaAss <> 0 Then
            If Not RitenuteLegRitenutaRkAll(lProgrNotaAss, dttNotaAss) Then
              Exit Sub
            End If

            If dttNotaAss.Rows.Count > 0 Then
              ' The stored note is rebound to this registration and appended as the last row,
              ' which is the row the later block updates.
              With dttNotaAss.Rows(0)
                .Item("rt_datdoc") = NTSCDate(IIf(strDatdoc = "", strDatreg, strDatdoc))
                .Item("rt_flcont") = "S"
                .Item("rt_datreg") = NTSCDate(strDatreg)
                .Item("rt_numreg") = lNumeroReg
                .Item("rt_alfdoc") = strAlfDoc
                .Item("rt_numdoc") = lNumdoc
                .Item("rt_ricfatt") = "S"
                .Item("rt_rigareg") = 1
              End With
              dsShared.Tables("RITENUT").ImportRow(dttNotaAss.Rows(0))
              dttNotaAss.Clear()
            Else
              ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128152302395241269, "Gestione ritenute: non è stato possibile reperire dati dalla notula registrata al progressivo '|" & lProgrNotaAss.ToString & "|'")))
              Exit Sub
            End If
          Else
            '-- Numera abbinata
            lProgrRitenuta = oCldPrin.LegNuma(strDittaCorrente, "RT", " ", 0, True)
            ' A zero from LegNuma is raised to 1 before AggNuma, so rt_progr is never taken from a
            ' zero counter.
            If lProgrRitenuta = 0 Then lProgrRitenuta = 1
            lProgrRitenuta = oCldPrin.AggNuma(strDittaCorrente, "RT", " ", 0, lProgrRitenuta, True, True, "", Nothing)

            '-- Instanzio una nuova riga in tabella ritenuta
            dsShared.Tables("RITENUT").Rows.Add(dsShared.Tables("RITENUT").NewRow)
            With dsShared.Tables("RITENUT").Rows(dsShared.Tables("RITENUT").Rows.Count - 1)
              .Item("codditt") = strDittaCorrente
              .Item("rt_datreg") = NTSCDate(strDatreg)
              .Item("rt_numreg") = lNumeroReg
              .Item("rt_rigareg") = 1
              .Item("rt_progr") = lProgrRitenuta
              .Item("rt_conto") = lCodClifor

              ' The party comes from the saved party for VAT registrations and from the reference
              ' row otherwise.
              If bRegistrazIva = True Then
                '-- nel caso di registrazioni da contabilità ivata inserisco
                '   il codice partita con quello della partita salvata
                .Item("rt_annpar") = nAnnpar
                .Item("rt_alfpar") = strAlfpar
                .Item("rt_numpar") = lNumpar
              Else
                '-- nel caso di registrazioni da contabilità generale inserisco
                '   relativamente alla riga di riferimento
                .Item("rt_annpar") = NTSCInt(dtrRow("pn_annpar"))
                .Item("rt_alfpar") = NTSCStr(dtrRow("pn_alfpar"))
                .Item("rt_numpar") = NTSCInt(dtrRow("pn_numpar"))
              End If
              .Item("rt_7totfat") = dTotDoc
              .Item("rt_iva") = dIva

              'Data effettiva
              .Item("rt_datdoc") = NTSCDate(IIf(strDatdoc = "", strDatreg, strDatdoc))

              .Item("rt_flcont") = "S"
              .Item("rt_datreg") = NTSCDate(strDatreg)
              .Item("rt_numreg") = lNumeroReg
              .Item("rt_alfdoc") = strAlfDoc
              .Item("rt_numdoc") = lNumdoc
              .Item("rt_7tipo") = 1
              ' This year falls back to the registration date when no document date is set. It is
              ' the year used to check the compensation reason below.
              .Item("rt_7annoc") = NTSCDate(IIf(strDatdoc = "", strDatreg, strDatdoc)).Year
              .Item("rt_rigareg") = 1

              ' Payee defaults, when the payee row was read, replace the rt_7tipo = 1 set above.
              If AdoAppoggio.Rows.Count > 0 Then
                .Item("rt_7tipo") = NTSCInt(AdoAppoggio.Rows(0).Item("pe_7tipo"))
                .Item("rt_codtpco") = NTSCInt(AdoAppoggio.Rows(0).Item("pe_7cdcau"))
                .Item("rt_percomp") = NTSCDec(AdoAppoggio.Rows(0).Item("pe_7perimp"))
                .Item("rt_perrite") = NTSCDec(AdoAppoggio.Rows(0).Item("pe_7perrit"))
                .Item("rt_7alicom") = NTSCDec(AdoAppoggio.Rows(0).Item("pe_7percom"))
                .Item("rt_prpercomp") = NTSCDec(AdoAppoggio.Rows(0).Item("pe_7perpre"))
              End If
              ' An unknown reason is reported and cleared, but processing continues. A valid one
              ' supplies the tax code that is checked next.
              If NTSCInt(.Item("rt_codtpco")) <> 0 Then
                '-- VERIFICA INTEGRITA' COD. CAUSALE COMPENSO
                If oCldPrin.ValCodiceDb(.Item("rt_codtpco").ToString, strDittaCorrente, "TABCAUS", "N", "", dttNotaAss, .Item("rt_7annoc").ToString, "", "") = False Then
                  ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759032670688000, "Causale compenso |" & .Item("rt_codtpco").ToString & "| inesistente per l'anno indicato (|" & .Item("rt_7annoc").ToString & "|).")))
                  .Item("rt_codtpco") = 0
                  .Item("xx_codtpco") = ""
                  dttNotaAss.Clear()
                Else
                  .Item("xx_codtpco") = dttNotaAss.Rows(0).Item("tb_descaus").ToString
                  .Item("rt_7cdtri") = dttNotaAss.Rows(0).Item("tb_codtri").ToString
                  dttNotaAss.Clear()
                End If
              End If
              If .Item("rt_7cdtri").ToString <> "" Then
                '-- VERIFICA INTEGRITA' COD. TRIBUTO
                If oCldPrin.ValCodiceDb(.Item("rt_7cdtri").ToString, strDittaCorrente, "TABTRIB", "S", "", dttNotaAss, "", "", "") = False Then
                  ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759032685976000, "Codice tributo |" & .Item("rt_7cdtri").ToString & "| inesistente")))
                  .Item("rt_7cdtri") = ""
                  dttNotaAss.Clear()
                Else
                  .Item("xx_7cdtri") = dttNotaAss.Rows(0).Item("tb_destrib").ToString
                  dttNotaAss.Clear()
                End If
              End If
              RitenuteCalcolaTotali(dsShared.Tables("RITENUT").Rows(dsShared.Tables("RITENUT").Rows.Count - 1), 0)
            End With
          End If
        End If

        ' bNotaModificata is set True before the loop and never cleared, so this block always runs
        ' on the last RITENUT row and overwrites the document, party, total and VAT values set
        ' while building it.
        If bNotaModificata Then
          With dsShared.Tables("RITENUT").Rows(dsShared.Tables("RITENUT").Rows.Count - 1)
            .Item("rt_datdoc") = NTSCDate(IIf(strDatdoc = "", strDatreg, strDatdoc))
            .Item("rt_alfdoc") = strAlfDoc
            .Item("rt_numdoc") = lNumdoc
            .Item("rt_annpar") = nAnnpar
            .Item("rt_alfpar") = strAlfpar
            .Item("rt_numpar") = lNumpar
            .Item("rt_7totfat") = dImporto
            .Item("rt_iva") = dIva
            ' Totals are recomputed only when rt_totdoc is zero, so an existing record keeps its
            ' stored totals.
            If NTSCInt(.Item("rt_totdoc")) = 0 Then
              RitenuteCalcolaTotali(dsShared.Tables("RITENUT").Rows(dsShared.Tables("RITENUT").Rows.Count - 1), 0)
            End If
          End With
        End If

        dsShared.Tables("RITENUT").AcceptChanges()
        '********************************************************
        e = New NTSEventArgs("VISRITFAT:", strDesconto)
        ThrowRemoteEvent(e)

        ' The reply is read as "ritenuta|enasarco|contrpercip". With fewer than three fields the
        ' index fails and the Catch handles it.
        dTotRitenuta770 = NTSCDec(e.RetValue.Split(Chr(124))(0))
        dTotEnasarco = NTSCDec(e.RetValue.Split(Chr(124))(1))
        dTotContrpercip = NTSCDec(e.RetValue.Split(Chr(124))(2))

      End If

    Catch ex As Exception

      ' The error is either rethrown or only raised as an event, depending on GestErrorCallThrow.
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      End If
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

    End Try

  End Sub

End Class
