' Validates a ledger causale code typed by the user and prepares the posting state that depends on
' it. The single function resets per-causale fields and shared tables, then runs a loop that may
' replace the code with a substitute causale tied to the company's accounting type, re-checking
' each replacement. It then checks the causale against the company type, the integrative flag,
' user permissions, the double-year setting and the VAT closing dates. For VAT causali it also
' loads the contra-account rows and fixes the VAT and customer/supplier accounts. Each rejection
' raises a remote event with a message and returns False; only full success returns True and fills
' the description.
Imports System.Data
Imports Microsoft.VisualBasic
Imports SytaVan.CLN__STD

Partial Public Class CLECGPRIN
    Inherits CLE__BASN

    'Variabili usate per la gestione dei totalizzatori

    Public Overridable Function edCausale_Validated(ByVal nCausale As Integer, _
                                        ByRef strDesCausale As String) As Boolean
        ' Backup of the current causale table, so a failed lookup can put the previously loaded
        ' causale row back.
        Dim dttCauCorr As New DataTable
        ' Kept as a variable, not built inline, because the yes/no question below must read
        ' RetValue from the same event object after the caller has answered.
        Dim oEvent As NTSEventArgs = Nothing
        ' Company accounting type from tb_aztipcont; the checks below compare it with "O", "S" and
        ' "C".
        Dim strTipos As String = ""
        ' Holds the pieces of the comma-separated list of blocked causali.
        Dim app() As String = Nothing
        Dim i As Integer = 0
        Try
            ' se non validare esci con valore true
            If bNonValidare Then
                ' The early exit skips every reset below, so the fields and shared tables keep
                ' whatever the previous causale left in them.
                edCausale_Validated = True
                Exit Function
            End If
            ' Every field tied to the previous causale is cleared first. strDesCausale stays empty
            ' on every failure path, because it is only filled once the closing-date check passes.
            strDesCausale = ""
            nOldtregiva = 0
            nCodatti = 0
            strMargine = "N"
            bVentilcorr = False
            nCodusatdef = 0
            bIvaAgricola = False
            ' Inizializzo il flag che contiene il numero di righe del curr. contropartita della causale
            gnCrighe = 0
            ' se professionisti nessuna causale deve movimentare i conti professionisti
            If bProfessionista Then
                ' Rows built for the previous causale are dropped, so they cannot be posted
                ' together with the new one.
                dsShared.Tables("PRFATT").Clear()
                dsShared.Tables("PRINCPAG").Clear()
            End If
            If bRitenute Then
                ' Withholding tables are cleared only when withholdings are managed, the same way
                ' the professional and asset tables are guarded.
                dsShared.Tables("RITENUT").Clear()
                dsShared.Tables("PAGCOMP").Clear()
            End If
            ' Pulitura cespiti 01/12/2008
            If bCespiti Then
                ' Asset movements are cleared only when asset management is active.
                dsShared.Tables("MOVCESP").Clear()
            End If
            ' cancello l' usato
            dsShared.Tables("MOVUSAT").Clear()
            ' The loop repeats only when the causale redirects to a substitute code. Each new code
            ' goes through the block list, the lookup, the chart check and the reserved-code check
            ' again, and the loop exits once no redirection applies.
            While True  ' --------------------------------------------------------------------------------------------------------------------------------------
                'se la causale è 0 non eseguo alcun controllo
                If nCausale = 0 Then
                    ' Zero means no causale: it returns False without a message, after the shared
                    ' tables have already been cleared.
                    edCausale_Validated = False
                    Exit Function
                End If
                ' Verifico che la causale non sia stata bloccata dall'amministratore 01/12/2008
                If strCausNotAllow <> "" Then
                    ' The block list is split on commas and each entry is converted to an integer,
                    ' so a list "10,25" with nCausale 25 rejects the code.
                    app = strCausNotAllow.Split(CChar(","))
                    For i = 0 To app.Length - 1
                        If NTSCInt(app(i)) = nCausale Then
                            ' The message goes to the caller as a remote event; the function
                            ' itself only returns False.
                            ThrowRemoteEvent(New NTSEventArgs("", _
                                                              oApp.Tr(Me, 127983064655156250, "La causale selezionata non è utilizzabile (blocco impostato dall'amministratore)")))
                            edCausale_Validated = False
                            Exit Function
                        End If
                    Next


                End If

                ' Carico la tabella delle causali con nCausale
                dttCauCorr = dttTabcauc.Copy

                ' Controllo la Presenza della causale nel DB
                If oCldPrin.ValCodiceDb(nCausale.ToString, strDittaCorrente, "TABCAUC", "N", "", dttTabcauc, "", "", "") = False Then
                    ' The lookup fails when the code is not found in TABCAUC for the current
                    ' company.
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127982986562031250, "Causale obbligatoria")))
                    ' Puts the copied table back, so the previously selected causale row is still
                    ' there after the failed lookup.
                    dttTabcauc = dttCauCorr.Copy
                    edCausale_Validated = False
                    Exit Function
                End If
                ' These flags come from the causale row, but the VAT branch below can force
                ' strObbddoc and strObbnpro to "S".
                strObbddoc = dttTabcauc.Rows(0).Item("tb_obbddoc").ToString
                strObbndoc = dttTabcauc.Rows(0).Item("tb_obbndoc").ToString
                strObbnpro = dttTabcauc.Rows(0).Item("tb_obbnpro").ToString
                strGestdtciva = dttTabcauc.Rows(0).Item("tb_gestdtciva").ToString
                strTipoDocIva = dttTabcauc.Rows(0).Item("tb_tdociva").ToString
                bCausaleSpecifica = False
                ' An empty tb_codpcon means the causale is not tied to a chart of accounts, so
                ' bCausaleSpecifica stays False.
                If dttTabcauc.Rows(0).Item("tb_codpcon").ToString.Trim <> "" Then
                    ' The causale value is trimmed and both sides are upper-cased, so "abc "
                    ' matches a company chart "ABC".
                    If dttTabcauc.Rows(0).Item("tb_codpcon").ToString.Trim.ToUpper <> strCodpcon.ToUpper Then
                        ThrowRemoteEvent(New NTSEventArgs("", _
                                                          oApp.Tr(Me, 127983072465625000, "La causale selezionata è associata ad un piano dei conti diverso da quello utilizzato dalla ditta in uso!")))
                        edCausale_Validated = False
                        Exit Function
                    End If
                        ' A chart-specific causale later takes its customer/supplier account
                        ' straight from cs_cd in the first contra row.
                        bCausaleSpecifica = True
                End If

                ' This check runs only after the lookup, so a reserved code missing from the table
                ' is rejected as a missing causale instead.
                If nCausale = 9999 Or nCausale = 9998 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128261347580190000, "Le causali 9998 e 9999 sono riservate per uso interno")))
                    edCausale_Validated = False
                    Exit Function
                End If

                ' SOLO PER LE DITTE DI TIPO PROFESSIONISTI nIvaDiff è assegnata nel
                ' Observer_cldPrin_estraiValoriChiave della CLECGPRIN
                If nIvaDiff <> -1 Then
                    ' Perchè è uguale a -1 ? 
                    ' Perchè una variabile viene assegnata -1 quando nIvadiff = vbNullString
                    ' e nIvadiff = vbNullString solo quando l'utente apre il programma per mettere una nuova registrazione.
                    ' In questo modo nelle linee successive si evitano due passaggi importanti :
                    ' 1) Ad ogni cambiamento di riga nel Log_Changed della griglia del programma L17 non vado a
                    ' rileggere la tabella tb_tipmov presente in tabcauc. Così facendo tale valore che viene letto
                    ' sia nella CLE che nella GRID viene sempre assegnato alla variabile nIvaddif di modo da 
                    ' indirizzarci verso quale griglia  di L17 utilizzare (OPERAZIONE ORDINARIA, QUADRATURA VENDITA etc)
                    Select Case dttTabcauc.Rows(0).Item("tb_tipmov").ToString
                        ' Maps the movement type to nIvaDiff: "O" gives 1, "Q" gives 2 and any
                        ' other value gives 0. The mapping is skipped while nIvaDiff is -1.
                        Case "O"
                            nIvaDiff = 1
                        Case "Q"
                            nIvaDiff = 2
                        Case Else
                            nIvaDiff = 0
                    End Select
                End If
                ' Only the exact value "S" turns on the required sequence; any other value turns
                ' it off.
                If dttTabcauc.Rows(0).Item("tb_seqobb").ToString = "S" Then
                    bSeqObbl = True
                Else
                    bSeqObbl = False
                End If
                ' Read again on every pass of the loop, from row 0 of dttTabesco.
                strTipos = dttTabesco.Rows(0).Item("tb_aztipcont").ToString

                ' The three redirection rules are tried in order and only the first match applies:
                ' simplified non-professional uses tb_codcause, "O" or "C" professional uses
                ' tb_codcaupor, and simplified professional uses tb_codcaupse. For example, a
                ' simplified non-professional company with tb_codcause 120 switches to 120 and
                ' sends "CAUSALE_N:120".
                If bSemplif And Not bProfessionista And NTSCInt(dttTabcauc.Rows(0).Item("tb_codcause")) <> 0 Then
                    nCausale = NTSCInt(dttTabcauc.Rows(0).Item("tb_codcause"))
                    ' The "CAUSALE_N:" event tells the caller which code now replaces the one
                    ' typed.
                    ThrowRemoteEvent(New NTSEventArgs("CAUSALE_N:" & dttTabcauc.Rows(0).Item("tb_codcause").ToString, ""))
                ElseIf _
                    (strTipos = "O" Or strTipos = "C") And _
                    bProfessionista And _
                    NTSCInt(dttTabcauc.Rows(0).Item("tb_codcaupor")) <> 0 Then

                    nCausale = NTSCInt(dttTabcauc.Rows(0).Item("tb_codcaupor"))
                    ThrowRemoteEvent(New NTSEventArgs("CAUSALE_N:" & dttTabcauc.Rows(0).Item("tb_codcaupor").ToString, ""))
                ElseIf _
                    bSemplif And _
                    bProfessionista And _
                    NTSCInt(dttTabcauc.Rows(0).Item("tb_codcaupse")) <> 0 Then
                    nCausale = NTSCInt(dttTabcauc.Rows(0).Item("tb_codcaupse"))
                    ThrowRemoteEvent(New NTSEventArgs("CAUSALE_N:" & dttTabcauc.Rows(0).Item("tb_codcaupse").ToString, ""))
                Else
                  ' No substitute applies, so the causale now in dttTabcauc is the final one.
                  Exit While
                End If
            End While ' --------------------------------------------------------------------------------------------------------------------------------------

            '*****************************************************************
            'Controlli relativi al tipo cont
            '*****************************************************************
            Select Case dttTabcauc.Rows(0).Item("tb_tipcont").ToString
                ' tb_tipcont limits the company types allowed; a value not listed here passes with
                ' no check. Type "1" needs an ordinary ("O") company that is not professional.
                Case "1"
                    If strTipos <> "O" Or bProfessionista Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127983126885468750, "La causale selezionata può essere utilizzata solo con Contabilità ordinarie (no professionisti)!")))
                        edCausale_Validated = False
                        Exit Function
                    End If
                Case "2"
                    ' Type "2" needs a simplified ("S") company that is not professional.
                    If strTipos <> "S" Or bProfessionista Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127983126862343750, "La causale selezionata può essere utilizzata solo con Contabilità semplificate (no professionisti)!")))
                        edCausale_Validated = False
                        Exit Function
                    End If
                Case "3"
                    ' Type "3" needs a simplified professional company whose tb_azcoprof is "N" or
                    ' "I".
                    If strTipos <> "S" Or Not bProfessionista _
                    Or Not (dttTabesco.Rows(0).Item("tb_azcoprof").ToString = "N" _
                        Or dttTabesco.Rows(0).Item("tb_azcoprof").ToString = "I") Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127983126835625000, "La causale selezionata può essere utilizzata solo con Contabilità professionisti Semplificate (senza reg. Inc/Pag)!")))
                        edCausale_Validated = False
                        Exit Function
                    End If
                Case "4"
                    ' Type "4" only excludes professional companies.
                    If bProfessionista Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759031398808000, "La causale selezionata può essere utilizzata solo con ditte NON di tipo professionisti!")))
                        edCausale_Validated = False
                        Exit Function
                    End If
                Case "5"
                    ' Type "5" allows only professional companies.
                    If Not bProfessionista Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127983126812812500, "La causale selezionata può essere utilizzata solo con ditte di tipo professionisti!")))
                        edCausale_Validated = False
                        Exit Function
                    End If
                Case "6"
                    ' Type "6" accepts any "C" company, and an "O" company only when it is
                    ' professional.
                    If Not (strTipos = "C" Or (strTipos = "O" And bProfessionista)) Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127983127336718750, "La causale selezionata può essere utilizzata solo con Contabilità Professionisti ordinarie o con cronoligico!")))
                        edCausale_Validated = False
                        Exit Function
                    End If
                Case "7"
                    ' Type "7" only rejects simplified companies, so "O" and "C" both pass.
                    If strTipos = "S" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127983127640625000, "La causale selezionata può essere utilizzata solo con contabilità ordinarie!")))
                        edCausale_Validated = False
                        Exit Function
                    End If
                Case "8"
                    ' Type "8" accepts a simplified non-professional company, or a simplified
                    ' professional company with tb_azcoprof "N" or "I".
                    If Not (strTipos = "S" And Not bProfessionista) _
                    And Not (strTipos = "S" And bProfessionista _
                             And (dttTabesco.Rows(0).Item("tb_azcoprof").ToString = "N" _
                                  Or dttTabesco.Rows(0).Item("tb_azcoprof").ToString = "I")) Then

                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127983128631406250, "La causale selezionata può essere utilizzata solo con contabilità semplificate (senza reg. Inc/Pag)!")))
                        edCausale_Validated = False
                        Exit Function
                    End If
            End Select

            '******************************************************************
            'Segnalazione se la il movimento verrà riportato sui registri I.V.A.
            '******************************************************************
            If dttTabcauc.Rows(0).Item("tb_tipreg").ToString.Trim = "" _
            And strTipos = "S" _
            And (Not bProfessionista _
                 Or (bProfessionista _
                     And (dttTabesco.Rows(0).Item("tb_azcoprof").ToString = "N" _
                          Or dttTabesco.Rows(0).Item("tb_azcoprof").ToString = "I") _
                    )) _
            Then
                ' Asked only when the causale has no VAT register type and the company is
                ' simplified (non-professional, or professional with tb_azcoprof "N" or "I").
                oEvent = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 127983132201406250, "La causale selezionata genererà una registrazione che non verrà stampata sui reg. IVA. Proseguo?"))
                ThrowRemoteEvent(oEvent)
                ' Only the answer "NO" stops validation; any other RetValue continues.
                If oEvent.RetValue = "NO" Then
                    edCausale_Validated = False
                    Exit Function
                End If
            End If
            If dttTabcauc.Rows(0).Item("tb_pnint").ToString = "N" _
            And strPnint = "S" Then
                ' The causale flag and strPnint must agree only when one is "N" and the other is
                ' "S"; any other pair of values passes both checks.
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127983134624062500, "La causale selezionata può essere utilizzata solo per registrazioni normali (non integrative)!")))
                edCausale_Validated = False
                Exit Function
            End If

            If dttTabcauc.Rows(0).Item("tb_pnint").ToString = "S" _
            And strPnint = "N" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127983134867968750, "La causale selezionata può essere utilizzata solo per registrazioni integrative!")))
                edCausale_Validated = False
                Exit Function
            End If
            ' 01/12/2008
            If oApp.oGvar.bGestAccconf Then
                ' The permission check is sent "INS" for a new registration and "MOD" otherwise,
                ' with the causale code as the last argument.
                If Not CType(oCleComm, CLELBMENU).AccconfCheck(dttAccconf, _
                                                        IIf(bNew, "INS", "MOD").ToString, _
                                                        strDittaCorrente, _
                                                        "1", _
                                                        "", _
                                                        0, _
                                                        0, _
                                                        0, _
                                                        nCausale) Then
                    ' The causale number is placed between "|'" and "'|" inside the translated
                    ' message.
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129542697987812500, "Utente non abilitato all'utilizzo della causale |'" & nCausale.ToString & "'|")))
                    edCausale_Validated = False
                    Exit Function
                End If
            End If
            'controllo se la causale è valida per il doppio esercizio
            Select Case dttTabcauc.Rows(0).Item("tb_tipuso").ToString
                ' Use type "1" has no restriction; any value other than "1" or "2" also passes.
                Case "1"
                Case "2"
                    ' Use type "2" needs tb_azdoppes set to "S" on the company.
                    If dttDitta.Rows(0).Item("tb_azdoppes").ToString <> "S" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127983135504687500, "La causale selezionata può essere utilizzata solo in regime di doppio esercizio!")))
                        edCausale_Validated = False
                        Exit Function
                    End If
            End Select
            'inizializzo eventuale variabile che contiene il conto cf
            lContoCF = 0
            ' carico l'array contenente tutte le righe della contropatita della causale
            If nCausale > 0 Then
                ' Loads the contra-account rows of the causale into the CAUCSET table of dsShared,
                ' which the VAT branch below reads by index.
                oCldPrin.CaricaArrayCaucset(nCausale, True, dsShared)
            End If
            ' verifico se la causale è relativa ad una registrazione iva
            bRegistrazIva = False
            ' A register type that is neither empty nor a single space marks the causale as a VAT
            ' registration.
            If dttTabcauc.Rows(0).Item("tb_tipreg").ToString <> "" _
            And dttTabcauc.Rows(0).Item("tb_tipreg").ToString <> " " Then
                ' Disabilito/Abilito campi data documento e numero documento
                bRegistrazIva = True
                If bNew Then
                    ' A new registration starts from contra row 0; an existing one keeps the row
                    ' index it already had.
                    nCsrigaCF = 0
                End If
                ' Reads row nCsrigaCF of CAUCSET, so the causale must have at least nCsrigaCF+1
                ' contra rows. With fewer rows this raises an exception, which the Catch block
                ' handles.
                nCsrigaOpen = NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_riga"))

                ' A VAT registration always needs the document date, and it needs the protocol
                ' number whenever the document number is needed.
                strObbddoc = "S"
                If strObbndoc = "S" Then
                    strObbnpro = "S"
                End If

                strTregiva1 = dttTabcauc.Rows(0).Item("tb_tipreg").ToString
                strTregiva2 = dttTabcauc.Rows(0).Item("tb_tipreg2").ToString
                nRegiva1 = NTSCInt(dttTabcauc.Rows(0).Item("tb_numregi"))
                nRegiva2 = NTSCInt(dttTabcauc.Rows(0).Item("tb_numregi2"))
                ' Protocol suffixes are set to "§" and protocol numbers to 0 for both registers.
                strAlfpro1 = "§"
                strAlfpro2 = "§"
                nNumpro1 = 0
                nNumpro2 = 0
                ' With no VAT account on the causale, both accounts stay 0 with signs D and A.
                ' Since the register type is set on this path, the register-1 check below then
                ' rejects the causale unless tb_tipreg holds only blanks.
                If NTSCStr(dttTabcauc.Rows(0).Item("tb_contiva")) = "" Then
                    lCurContiva1 = 0
                    strSegnoContiva1 = "D"
                    lCurContiva2 = 0
                    strDesCurContiva2 = ""
                    strSegnoContiva2 = "A"
                Else
                    strSegnoContiva1 = dttTabcauc.Rows(0).Item("tb_segnoiva").ToString
                    strSegnoContiva2 = dttTabcauc.Rows(0).Item("tb_segnoiva2").ToString
                    ' Each register's VAT account is resolved from the causale's contra-code and
                    ' account fields.
                    lCurContiva1 = oCldPrin.TrovaContoDaContrEConto _
                                   (strDittaCorrente, _
                                    NTSCInt(dttTabcauc.Rows(0).Item("tb_ccontriva")), _
                                    NTSCInt(dttTabcauc.Rows(0).Item("tb_contiva")))
                    lCurContiva2 = oCldPrin.TrovaContoDaContrEConto _
                                   (strDittaCorrente, _
                                    NTSCInt(dttTabcauc.Rows(0).Item("tb_ccontriva2")), _
                                    NTSCInt(dttTabcauc.Rows(0).Item("tb_contiva2")))
                    If lCurContiva2 <> 0 Then
                        ' The second account is looked up in ANAGRA, with strDesCurContiva2 passed
                        ' to receive its description.
                        oCldPrin.ValCodiceDb(lCurContiva2.ToString, strDittaCorrente, "ANAGRA", "N", strDesCurContiva2, Nothing, "", "", "")
                    End If
                End If
                ' A register type with no resolved VAT account is rejected, one check for each
                ' register.
                If lCurContiva1 = 0 And strTregiva1.Trim <> "" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127977050859062500, "Attenzione: non è stato possibile ottenere il sottoconto IVA per il registro numero 1!")))
                    edCausale_Validated = False
                    Exit Function
                End If
                If lCurContiva2 = 0 And strTregiva2.Trim <> "" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127977050996093750, "Attenzione: non è stato possibile ottenere il sottoconto IVA per il registro numero 2!")))
                    edCausale_Validated = False
                    Exit Function
                End If
                'Ottengo il segno del conto di chiusura sempre del gruppo cf
                If dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_darave").ToString.Trim = "" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127983774264531250, "La causale selezionata non è stata compilata correttamente: nella prima riga di contropartite deve essere specificato se il conto deve essere gestito in DARE o in AVERE!")))
                    edCausale_Validated = False
                    Exit Function
                End If
                strSegnoContoCf = dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_darave").ToString
                ' "B" is treated as "A" and "E" as "D", so strSegnoContoCf ends up as "A", "D" or
                ' any other value copied unchanged.
                If strSegnoContoCf = "B" Then strSegnoContoCf = "A"
                If strSegnoContoCf = "E" Then strSegnoContoCf = "D"
                strTipoContoCf = dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_tcd").ToString
                If bCausaleSpecifica Then
                    ' For a chart-specific causale, cs_cd is used directly as the account.
                    lContoCF = NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_cd"))
                End If
                ' 07/05/2010
                ' gestione conto/contropartita tramite contratto
                If lContoCF = 0 _
                And (NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_ccd")) > 0 _
                         Or NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_cd")) > 0) Then
                    ' Otherwise, if either code is positive, the account is resolved from the
                    ' pair. For example, cs_ccd 5 with cs_cd 0 still goes through the lookup.
                    lContoCF = oCldPrin.TrovaContoDaContrEConto _
                               (strDittaCorrente, _
                                NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_ccd")), _
                                NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_cd")))
                End If
                If lContoCF <> 0 Then
                    ' Sent only when an account was found, so the caller can fill in the
                    ' customer/supplier account.
                    ThrowRemoteEvent(New NTSEventArgs("CONTO__CF:" & lContoCF.ToString, ""))
                End If

                ' Imposto le costanti dove c'è da inicare quante righe deve avere il curr. della contropartita
                ' relativo alla causale selezionata
                gnCrighe = 1


            End If
            ' inizializzo variabili per la gestione dei totalizzatori
            AggiornaTotalizzatori()

            ' Types "O" and "Q" are rejected when the registration date is on or before either
            ' closing date. For example, a registration dated 15/03 against a closing date of
            ' 31/03 is refused.
            If _
                (dttTabcauc.Rows(0).Item("tb_tipmov").ToString = "O" _
                Or dttTabcauc.Rows(0).Item("tb_tipmov").ToString = "Q") _
                And _
                (NTSCDate(strDatreg) <= NTSCDate(dttDitta.Rows(0).Item("tb_dtulliq")) _
                Or NTSCDate(strDatreg) <= NTSCDate(dttDitta.Rows(0).Item("tb_dtulliqtri"))) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127983705395000000, "Non è possibile usare causali che movimentano l'IVA ad esegibilità differita in quanto la data di registrazione non è superiore alla data di chiusura IVA!")))
                edCausale_Validated = False
                Exit Function
            Else
                ' The only place the description is returned, so the caller gets it only once
                ' every earlier check has passed.
                strDesCausale = dttTabcauc.Rows(0).Item("tb_descauc").ToString
            End If
            ' An advance causale needs a payment method loaded into nCodpagAcconti; zero rejects
            ' it.
            If NTSCStr(dttTabcauc.Rows(0).Item("tb_flacconto")) = "S" _
            And nCodpagAcconti = 0 Then ' nCodpagAcconti caricata in CheckExAccount
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130040300433171814, "Con la causale di tipo 'Acconti da clienti o fornitori' deve essere codificata nelle fome di pagamento almeno una di tipo 'Rimessa diretta'")))
                edCausale_Validated = False
                Exit Function
            End If
            '-----------------------------------------------------------------------------
            ' 24/01/2013  23:18:09
            ' Controllo splitPayment
            '----------------------------------------------------------------------------
            If NTSCStr(dttTabcauc.Rows(0).Item("tb_tipmov")) = "P" _
            And lContoIVASplitPayment = 0 Then
                ' Split-payment causali (type "P") need the split-payment VAT account to be set;
                ' zero rejects them.
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130655352662494337, "ATTENZIONE: la causale di contabilità gestisce l'IVA split payment," & vbCrLf _
                                                       & "ma non è stato impostato il conto/la contropartita IVA Split payment in personalizzazione contabilità generale")))
                edCausale_Validated = False
                Exit Function
            End If
            If NTSCStr(dttTabcauc.Rows(0).Item("tb_tipmov")) = "P" _
            Then
                ' Overrides the value of 1 set in the VAT branch, so split payment needs the
                ' larger row count before the footer can be entered.
                gnCrighe = 3                ' impongo una riga delle contropartite IVA prima di poter continuare l'inserimento del piede

            End If

            ' Reached only after every check passed and the description has been filled.
            edCausale_Validated = True
        Catch ex As Exception
            ' The error goes either back out as an exception or to the caller as an event. In the
            ' event case the function returns False, the default for an unassigned Boolean result.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
End Class
