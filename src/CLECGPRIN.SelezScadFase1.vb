' Validates the current accounting entry and gathers the open due-date items (scadenze) it can
' settle, returning them in dsTmp as a table named SCADEN. A registered custom function can
' replace the whole routine. Otherwise, when a causale is loaded, the routine checks the causale,
' the current grid row and the entry's rows, and works out the causale row and the gain/loss
' accounts used for rounding differences. It then loads scadenze for the row's account, or for a
' filter that the UI returns through a remote event. Finally it drops withholding-tax and
' deferred-VAT items as needed and returns True only if rows remain.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLNClassiRitorno
Imports System.Collections
Imports SytaVan.NTSXml
Imports SytaVan.CLDCGPRIN

Partial Public Class CLECGPRIN
	Inherits CLE__BASN

    ''' <summary>
    ''' Returns True when dsTmp holds at least one selectable due-date item. strErr carries the
    ''' blocking message on False, but a warning can also be left in it on True. nRigaAbbuono ends
    ''' as a causale row number, 0, or -1 when rounding differences can't be booked. lAbbAtt and
    ''' lAbbPas receive the gain and loss account codes. strTipoCF receives the row account's
    ''' client/supplier type.
    ''' </summary>
    Public Overridable Function SelezScadFase1(ByRef dtrCurr As DataRow, ByVal bDaDist As Boolean, ByVal bDaPt As Boolean, ByVal bDaMav As Boolean, ByVal bDaPvr As Boolean, ByRef lAbbAtt As Integer, ByRef lAbbPas As Integer, ByRef nRigaAbbuono As Integer, ByRef dsTmp As DataSet, ByRef strTipoCF As String, ByRef strErr As String, ByVal bZoomAcconti As Boolean, ByVal bDaDistRIBA As Boolean) As Boolean
        Dim dttTmp As New DataTable()
        Dim i As Integer
        Dim drwTmp() As DataRow = Nothing
        Dim NTSEvent As NTSEventArgs
        Dim strWhereSca As String
        ' Thirteen slots (indexes 0 to 12), one per parameter and in declaration order, so the
        ' custom hook can read the arguments and hand back the ByRef ones by position.
        Dim aParams(12) As Object
        Dim arlPar As ArrayList
        Dim oRet As Object

        Try
            ' The result stays False on every Exit Function path below and on a handled exception,
            ' so only the explicit Return True lines report success.
            SelezScadFase1 = False

            i = 0
            strWhereSca = ""

            oRet = Nothing
            aParams(0) = dtrCurr
            aParams(1) = bDaDist
            aParams(2) = bDaPt
            aParams(3) = bDaMav
            aParams(4) = bDaPvr
            aParams(5) = lAbbAtt
            aParams(6) = lAbbPas
            aParams(7) = nRigaAbbuono
            aParams(8) = dsTmp
            aParams(9) = strTipoCF
            aParams(10) = strErr
            aParams(11) = bZoomAcconti
            aParams(12) = bDaDistRIBA
            arlPar = New ArrayList(aParams)
            ' When a custom implementation handles the call, only the ByRef parameters are copied
            ' back from the list (the ByVal flags are not) and its return value becomes the
            ' result, skipping all standard logic.
            If CheckInvokeCustomFunction(CustomClass, Me, Reflection.MethodBase.GetCurrentMethod, arlPar, oRet) Then
                dtrCurr = CType(arlPar(0), DataRow)
                lAbbAtt = NTSCInt(arlPar(5))
                lAbbPas = NTSCInt(arlPar(6))
                nRigaAbbuono = NTSCInt(arlPar(7))
                dsTmp = CType(arlPar(8), DataSet)
                strTipoCF = NTSCStr(arlPar(9))
                strErr = NTSCStr(arlPar(10))
                Return CBool(oRet)
            End If

            ' The error text is cleared only after the custom hook, so a custom implementation
            ' sees the caller's incoming value in slot 10.
            strErr = ""

            'SE LA CAUSALE E' VUOTA NON ESEGUO I CONTROLLI SULLA RIGA CORRENTE
            If dttTabcauc.Rows.Count = 0 Then
            Else
                ' The advance-payment zoom has its own rules and returns from inside this block.
                ' It never reaches the rounding-account lookup or the withholding-tax and
                ' deferred-VAT filtering further down.
                If bZoomAcconti Then
                    ' devo usare uno zoom particolare per qeusto

                    If Not bRegistrazIva Then
                        strErr = oApp.Tr(Me, 129198806517675781, "Per utilizzare questa funzione la causale contabile deve movimentare almeno un registro IVA")
                        Return False
                    End If

                    If ((strTipoContoCf <> "C" And strTipoContoCf <> "F")) Then
                        strErr = oApp.Tr(Me, 129198808952509765, "Per utilizzare questa funzione il cliente/fornitore intestatario del documento deve essere gestito a partite e scadenze")
                        Return False
                    End If

                    If dttTabcauc.Rows(0)("tb_tipmov").ToString = "O" Then
                        strErr = oApp.Tr(Me, 129198823973876953, "Per utilizzare questa funzione la causale contabile NON deve essere del tipo 'Ft. IVA esegib. differita'")
                        Return False
                    End If


                    If dttTabcauc.Rows(0)("tb_seqobb").ToString = "S" Then
                        strErr = oApp.Tr(Me, 129201073678730469, "La causale contabile NON deve essere del tipo 'Sequenza obbligata'")
                        Return False
                    End If

                    ' Tables are removed from the caller's dataset before loading so that the
                    ' loaded table ends up at index 0 and can be renamed SCADEN.
                    dsTmp.Tables.Clear()


                    ' Only items on the side opposite to the account's sign are selected. For
                    ' example, an account with sign "A" loads items with sc_darave = 'D'.
                    If strSegnoContoCf = "A" Then
                        strWhereSca = "sc_darave = 'D'"
                    Else
                        strWhereSca = "sc_darave = 'A'"
                    End If
                    ' The account restriction is appended after a § separator. The conto argument
                    ' of the load call stays 0, so the account is filtered through this where
                    ' string alone.
                    strWhereSca = strWhereSca & "§sc_conto=" & lContoCF
                    ' come contropartita mi ha selezionato uno specifico conto, non faccio sottoconto
                    If Not oCldPrin.Apri_Carica_Scaden(dsTmp, strDittaCorrente, "", 0, True, 0, strPnint, strWhereSca) Then
                        Exit Function
                    End If

                    dsTmp.Tables(0).TableName = "SCADEN"

                    If dsTmp.Tables("SCADEN").Rows.Count = 0 Then
                        strErr = oApp.Tr(Me, 129198814302910156, "Sul cliente/fornitore selezionato non sono presenti scadenze aperte di sezione DARE/AVERE opposta a quella della registrazione")
                        dsTmp.Clear()
                        Exit Function
                    Else
                        Return True
                    End If
                End If

                ' All checks from here on concern the settlement of the current row and apply only
                ' to entries being created.
                If Not bNew Then
                    strErr = oApp.Tr(Me, 128082305059117262, "Funzione abilitata solo su nuove registrazioni")
                    Exit Function
                End If

                'FINCHE' NON HO ALMENO UNA RIGA IN PRIMA NOTA PROVVISORIA, NON FACCIO PARTIRE LA PROCEDURA
                If ((dtrCurr Is Nothing)) Then
                    strErr = oApp.Tr(Me, 129116552912646485, "Posizionarsi prima nella griglia delle contropartite ed inizializzare una nuova riga (oppure premere '0' nel campo conto della griglia)")
                    Exit Function
                End If

                ' Devo controllare che la causale selezionata sia una causale con prima riga 'saldo scadenza'

                If dttTabcauc.Rows(0)("tb_tipmov").ToString <> "X" And dttTabcauc.Rows(0)("tb_tipmov").ToString <> "Q" Then
                    strErr = oApp.Tr(Me, 128082306404410153, "Per utilizzare questa funzione la causale contabile deve essere del tipo 'Saldo scadenze' o 'Incasso Ft. IVA esegib. differita'")
                    Exit Function
                End If

                ' Selecting from a bank remittance list (distinta or RIBA) needs an empty account
                ' on the current row, because the accounts come from the selected items.
                If (bDaDist Or bDaDistRIBA) And NTSCInt(dtrCurr("pn_conto")) <> 0 Then
                    strErr = oApp.Tr(Me, 128094557764446125, "Per selezionare le scadenze da distinte nella griglia non devono essere presenti conti contabili")
                    Exit Function
                End If

                'SE HO UN RIGA VUOTA E CI SONO ALMENO 3 RIGHE IN PRIMA NOTA PROVVISORIA (2 reali + 1 vuota), NON FACCIO PARTIRE PROCEDURA
                'ERRORE IMPOSTO PERCHE' PUO' ESSERCI UN CONFLITTO FRA IL RECORD DI PARTENZA (VUOTO) E QUELLI DA AGGIUNGERE (REALI)
                If NTSCInt(dtrCurr("pn_conto")) = 0 Then
                    If dsShared.Tables("PRINOT").Rows.Count > 1 Then
                        'SE HO 2 RIGHE --> LA 1 A DEVE ESSERE SCADENZA E LA 2 A DEVE AVERE IL NUMERO CONTO A ZERO
                        If dsShared.Tables("PRINOT").Rows.Count = 2 And dsShared.Tables("PRINOT").Rows(0)("pn_scadenz").ToString = "N" Then
                            ' va bene
                        Else
                            If bDaMav Or bDaPt Or bDaDist Or bDaPvr Or bDaDistRIBA Then
                                strErr = oApp.Tr(Me, 128759031687096000, "Si possono selezionare scadenze senza indicare il codice del cliente/fornitore solo se nella griglia è presente una sola riga")
                                Exit Function
                            End If
                        End If
                    End If
                End If

                'Se è una scadenza ed ho compilato il numero conto raggruppo al conto relativo, altrimenti NO
                If NTSCStr(dtrCurr("pn_scadenz")) <> "S" And NTSCInt(dtrCurr("pn_conto")) <> 0 Then
                    ' Any other non-scadenza row with an account is refused.
                    If dtrCurr.Table.Rows.Count = 1 And NTSCDec(dtrCurr("pn_dare")) = 0 And NTSCDec(dtrCurr("pn_avere")) = 0 Then
                        dtrCurr("pn_conto") = 0
                        ' Svuoto il riferimento in CAUCSET
                        TogliRiferimentiCaucset(dtrCurr)
                    Else
                        strErr = oApp.Tr(Me, 128082329397470337, "Per utilizzare questa funzione posizionarsi su una riga intestata ad un cliente/fornitore gestito a scadenze")
                        Exit Function
                    End If
                End If

                ' A row that names an account must belong to a client or supplier, have party
                ' number 0 and be the only row of the entry with that account. Otherwise the
                ' settlement could not tell which row the selected items belong to.
                If NTSCInt(dtrCurr("pn_conto")) > 0 Then
                    ' Verifico di essere posizionato su una riga di cliente che non sia proveniente dal pagamento automatico dei fornitori
                    ' Il tipo Cliente/Fornitore è in tabanag nel campo strTipoCF, anche il contropartita deve essere di questo tipo

                    oCldPrin.ValCodiceDb(NTSCInt(dtrCurr("pn_conto")).ToString(), strDittaCorrente, "ANAGRA", "N", "", dttTmp, "", "", "")

                    If (dttTmp.Rows.Count > 0) Then
                        strTipoCF = dttTmp.Rows(0).Item("an_tipo").ToString
                    End If
                    ' dttTmp is emptied here because it is reused below to read the TABPECG
                    ' record.
                    dttTmp.Clear()
                    If strTipoCF <> "C" And strTipoCF <> "F" Then
                        strErr = oApp.Tr(Me, 128082344120856592, "Per utilizzare questa funzione posizionarsi su una riga intestata ad un cliente/fornitore")
                        Exit Function
                    End If

                    If NTSCInt(dtrCurr("pn_numpar")) <> 0 Then
                        strErr = oApp.Tr(Me, 128082344106936102, "Per utilizzare questa funzione posizionarsi su una riga intestata ad un cliente/fornitore gestito a scadenze con numero di partita uguale a 0")
                        Exit Function
                    End If

                    drwTmp = dsShared.Tables("PRINOT").Select("pn_riga > 0 AND pn_conto = " & NTSCInt(dtrCurr("pn_conto")).ToString)
                    If drwTmp.Length > 1 Then
                        strErr = oApp.Tr(Me, 128082344084882292, "Per utilizzare questa funzione posizionarsi su una riga intestata ad un cliente/fornitore non presente in altre righe della registrazione")
                        Exit Function
                    End If
                End If


                ' Rows generated from a causale row must be of operation type 2 or 3 to be
                ' expanded. Rows typed in freely (csriga 0) skip the search for a rounding row.
                If NTSCInt(dtrCurr("pn_csriga")) <> 0 Then

                    If NTSCInt(dtrCurr("xx_tipoop")) <> 3 And NTSCInt(dtrCurr("xx_tipoop")) <> 2 Then
                        strErr = oApp.Tr(Me, 128082344051723372, "Per utilizzare questa funzione la riga deve essere del tipo 'Fino a cambio seq.' oppure 'fino a residuo = 0' oppure la riga non deve essere di tipo 'preimpostata' dalla causale contabile")
                        Exit Function
                    End If

                    Dim bTrovato As Boolean

                    bTrovato = False
                    ' Active causale rows are read in cs_order, cs_riga order, so the row found
                    ' after the one linked to the current grid row is the next one in the causale
                    ' sequence.
                    drwTmp = dsShared.Tables("CAUCSET").Select("cs_deleted = 'N'", "cs_order, cs_riga")

                    For i = 0 To drwTmp.Length - 1
                        ' Because the reset happens at the top of each pass, a candidate is taken
                        ' only on the pass right after the matching row. For example, with causale
                        ' rows 1, 2, 3 and pn_csriga = 2, row 3 is picked.
                        nRigaAbbuono = 0

                        ' The first row after the match is checked and the loop stops there. Any
                        ' failed condition marks rounding as unsupported with -1 and leaves a
                        ' warning in strErr, but the function goes on.
                        If bTrovato And nRigaAbbuono = 0 Then
                            nRigaAbbuono = NTSCInt(drwTmp(i)("cs_riga"))

                            If drwTmp(i)("cs_darave").ToString = "B" Or drwTmp(i)("cs_darave").ToString = "E" Then
                                strErr = oApp.Tr(Me, 128082344024977262, "Attenzione: nell'impostazione della causale contabile la riga successiva a quella del cliente/fornitore, da utilizzare per registrare un eventuale abbuono, non può aver settato 'DARE Obbligatorio' o 'AVERE Obbligatorio'. Tale funzionalità non sarà gestita")
                                nRigaAbbuono = -1
                            End If

                            If drwTmp(i)("cs_tcd").ToString = "C" Or drwTmp(i)("cs_tcd").ToString = "F" Then
                                strErr = oApp.Tr(Me, 128082344001828582, "Attenzione: nell'impostazione della causale contabile la riga successiva a quella del cliente/fornitore, da utilizzare per registrare un eventuale abbuono, non può essere settata con tipo conto 'Cliente' o 'fornitore'. Tale funzionalità non sarà gestita")
                                nRigaAbbuono = -1
                            End If

                            If NTSCInt(drwTmp(i)("cs_cd")) <> 0 _
                                Or NTSCInt(drwTmp(i)("cs_ccd")) <> 0 Then
                                strErr = oApp.Tr(Me, 128082343981026052, "Attenzione: nell'impostazione della causale contabile la riga successiva a quella del cliente/fornitore, da utilizzare per registrare un eventuale abbuono, non deve avere sottoconto o contropartita proposta. Tale funzionalità non sarà gestita")
                                nRigaAbbuono = -1
                            End If
                            Exit For
                        End If

                        If NTSCInt(drwTmp(i)("cs_riga")) = NTSCInt(dtrCurr("pn_csriga")) Then
                            bTrovato = True
                        End If
                    Next

                    ' Still 0 means the linked row was the last causale row (or was never found),
                    ' so no row is left for the rounding difference.
                    If nRigaAbbuono = 0 Then
                        strErr = oApp.Tr(Me, 128082343964133772, "Attenzione: nell'impostazione della causale contabile la riga successiva a quella del cliente/fornitore non è stata mappata per poter registrare un eventuale abbuono. Tale funzionalità non sarà gestita")
                        nRigaAbbuono = -1
                    End If

                End If
            End If

            ' This step also runs when no causale is loaded; in that case nRigaAbbuono is whatever
            ' the caller passed in. The gain and loss accounts come from the first TABPECG record.
            ' Each account is built from a contropartita and account pair, and a result of 0 means
            ' not configured.
            If nRigaAbbuono <> -1 Then
                ' Prelevo i conti di abbuono attivo/passivo
                oCldPrin.ValCodiceDb("1", strDittaCorrente, "TABPECG", "N", "", dttTmp, "", "", "")
                lAbbAtt = oCldPrin.TrovaContoDaContrEConto(strDittaCorrente, NTSCInt(dttTmp.Rows(0)("tb_contrabat")), NTSCInt(dttTmp.Rows(0)("tb_conabat")))
                lAbbPas = oCldPrin.TrovaContoDaContrEConto(strDittaCorrente, NTSCInt(dttTmp.Rows(0)("tb_contrabpa")), NTSCInt(dttTmp.Rows(0)("tb_conabpa")))

                ' A missing gain or a missing loss account is enough to disable rounding, but the
                ' item selection still continues.
                If lAbbAtt = 0 Or lAbbPas = 0 Then
                    strErr = oApp.Tr(Me, 128082345915192112, "Attenzione: in personalizzazione Contabilità Generale non sono stati mappati conti/contropartite di abbuoni attivi/passivi. La funzionalità di generazione abbuono non sarà gestita")
                    nRigaAbbuono = -1
                End If
            End If

            ' Se la riga è intestata ad un cliente/fornitore vado altrimenti sulla selezione delle scadenze della zoom scadenze di sola lettura
            ' Verifico l'esistenza di scadenze aperte dopo avere agganciato e preso il valore dell'ultima
            If Not dtrCurr Is Nothing AndAlso NTSCInt(dtrCurr("pn_conto")) > 0 Then

                dsTmp.Tables.Clear()

                If Not oCldPrin.Apri_Carica_Scaden(dsTmp, strDittaCorrente, "", 0, True, NTSCInt(dtrCurr("pn_conto")), strPnint, "") Then
                    Exit Function
                End If

                dsTmp.Tables(0).TableName = "SCADEN"

                ' The emptied dataset is returned to the caller on failure, so the caller never
                ' receives a stale SCADEN table.
                If dsTmp.Tables("SCADEN").Rows.Count = 0 Then
                    strErr = oApp.Tr(Me, 128082380870637372, "Sul cliente/fornitore selezionato non sono presenti scadenze aperte")
                    dsTmp.Clear()
                    Exit Function
                End If

                ' Faccio puntare drRow ad una collezione di righe
                drwTmp = dsTmp.Tables("SCADEN").Select("", "sc_codvalu")

                If drwTmp.Length > 1 Then
                    For i = 1 To drwTmp.Length - 1
                        If NTSCInt(drwTmp(i)("sc_codvalu")) <> NTSCInt(drwTmp(i - 1)("sc_codvalu")) Then
                            strErr = oApp.Tr(Me, 128082384139293552, "Sul cliente/fornitore selezionato sono presenti scadenze con valute diverse. Elaborazione interrotta")
                            dsTmp.Clear()
                            Exit Function
                        End If
                    Next
                End If
            Else

                strWhereSca = ""

                ' The event tag tells the UI which selection screen to open. RIBA distinte are
                ' checked after ordinary distinte, so when both flags are set the ordinary tag is
                ' sent.
                If bDaDist Then
                    NTSEvent = New NTSEventArgs("VISSELDIS:", "")
                ElseIf bDaDistRIBA Then
                    ' mette nel WHERE della select quello che serve per l'apertura della zoom delle scadenze ancora da
                    ' chiudere con un saldo RIBA
                    NTSEvent = New NTSEventArgs("VISSELRIB:", "")
                ElseIf bDaPt Then
                    NTSEvent = New NTSEventArgs("VISSELPT_:", "")
                ElseIf bDaMav Then
                    NTSEvent = New NTSEventArgs("VISSELMAV:", "")
                ElseIf bDaPvr Then
                    NTSEvent = New NTSEventArgs("VISSELPVR:", "")
                Else
                    NTSEvent = New NTSEventArgs("VISSELSCA:", "")
                End If

                ThrowRemoteEvent(NTSEvent)
                strWhereSca = NTSEvent.RetValue

                ' An empty filter returned by the UI ends the function with False and no message,
                ' which lets a cancelled selection pass silently.
                If strWhereSca = "" Then
                    Exit Function
                End If

                dsTmp.Tables.Clear()
                ' Postal, MAV and PVR selections use their own loaders, which receive the filter
                ' and strErr. Every other source, including RIBA, uses the shared load and passes
                ' the RIBA flag to it.
                If bDaPt Then
                    If Not SelezScadFase1_PT(strWhereSca, dsTmp, strErr) Then
                        Exit Function
                    End If
                ElseIf bDaMav Then
                    If Not SelezScadFase1_MAV(strWhereSca, dsTmp, strErr) Then
                        Exit Function
                    End If
                ElseIf bDaPvr Then
                    If Not SelezScadFase1_PVR(strWhereSca, dsTmp, strErr) Then
                        Exit Function
                    End If
                Else
                    If Not oCldPrin.Apri_Carica_Scaden(dsTmp, strDittaCorrente, "", 0, True, 0, strPnint, strWhereSca, bDaDistRIBA) Then
                        Exit Function
                    End If
                End If

                ' Verifica consistenza imoprto della scadenza in DISTINTA con l'importo dell'emissione effetso

                If bDaDistRIBA Then
                    For Each drMente As DataRow In dsTmp.Tables("SCADEN_TMP").Rows
                        drwTmp = dsTmp.Tables("SCADEN").Select("sc_controp = " & drMente("sc_controp").ToString _
                                & "AND sc_annpar = " & drMente("sc_annpar").ToString _
                                & "AND sc_alfpar = " & CStrSQL(drMente("sc_alfpar")) _
                                & "AND sc_numpar = " & drMente("sc_numpar").ToString _
                                & "AND sc_numrata = " & drMente("sc_numrata").ToString)
                        ' When no matching item is found, there is nothing to compare and the
                        ' distinta row is skipped.
                        If drwTmp.Length = 0 Then
                            ' caso particolare che può verificarsi solo con post-it alterato
                            Continue For
                        End If
                        ' On a mismatch the user is warned and the item is dropped from SCADEN and
                        ' committed at once. The loop runs over SCADEN_TMP rows, not SCADEN rows.
                        If NTSCDec(drMente("sc_importoda")) <> NTSCDec(drwTmp(0)("sc_importoda")) Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129431153209794922, "" _
                                        & "ATTENZIONE: nella distinta è presente una scadenza con IMPORTO DIVERSO da quello contenuto nella registrazione di emissione effetti" & vbCrLf _
                                        & "Probabilmente la registrazione di emissione effetti è stata modificata dopo la generazione della distinta in banca." & vbCrLf _
                                        & "Provvedere manualmente a saldare il conto 'clienti c/rb' con il 'cliente'" & vbCrLf _
                                        & "Estremi della scadenza: Contropartita / Anno / serie / numero / rata / importo distinta / importo emissione effetti" & vbCrLf _
                                        & "|" _
                                        & drMente("sc_controp").ToString & " / " _
                                        & drMente("sc_annpar").ToString & " / " _
                                        & CStrSQL(drMente("sc_alfpar")) & " / " _
                                        & drMente("sc_numpar").ToString & " / " _
                                        & drMente("sc_numrata").ToString & " / " _
                                        & NTSCDec(drMente("sc_importoda")).ToString(oApp.FormatImporti) & " / " _
                                        & NTSCDec(drwTmp(0)("sc_importoda")).ToString(oApp.FormatImporti) _
                                        & "|" & vbCrLf _
                                        & "Scadenza non importata")))
                            drwTmp(0).Delete()
                            dsTmp.Tables("SCADEN").AcceptChanges()
                        End If
                    Next
                    ' The helper table is removed once checked, so the table renamed to SCADEN
                    ' just below is the index-0 table.
                    dsTmp.Tables("SCADEN_TMP").Clear()
                    dsTmp.Tables.Remove("SCADEN_TMP")
                End If

                Try
                    ' A rename failure because no table was loaded returns False. Any other
                    ' failure is ignored and execution continues.
                    dsTmp.Tables(0).TableName = "SCADEN"
                Catch ex As Exception
                    If dsTmp.Tables.Count = 0 Then
                        Return False
                    End If
                End Try

                ' ossia se sto cercando di importar le scadenze nella esplosione
                If Not dtrCurr Is Nothing AndAlso NTSCInt(dtrCurr("pn_conto")) = 0 Then
                    'cancella dalla dataset scadenze lo scadenziario già inserito
                    'così facendo, le successive eliminazioni per tipo str funzionano meglio
                    For Each drwSca As DataRow In dsShared.Tables("SCADEN").Rows
                        If dsShared.Tables("PRINOT").Select("pn_riga > 0 AND pn_conto = " & drwSca("sc_conto").ToString _
                                        & " AND pn_annpar = " & drwSca("sc_annpar").ToString _
                                        & " AND pn_alfpar = " & CStrSQL(drwSca("sc_alfpar")) _
                                        & " AND pn_integr = " & CStrSQL(drwSca("sc_integr")) _
                                        & " AND pn_numpar = " & drwSca("sc_numpar").ToString).Length = 0 Then
                            drwSca.Delete()
                        End If
                    Next
                    dsShared.Tables("SCADEN").AcceptChanges()
                    ' A loaded item that matches a kept shared item on the same key is deleted, so
                    ' no party already in the entry is offered again.
                    For Each drwSca As DataRow In dsTmp.Tables("SCADEN").Rows
                        If dsShared.Tables("SCADEN").Select("sc_conto = " & drwSca("sc_conto").ToString _
                                        & " AND sc_annpar = " & drwSca("sc_annpar").ToString _
                                        & " AND sc_alfpar = " & CStrSQL(drwSca("sc_alfpar")) _
                                        & " AND sc_integr = " & CStrSQL(drwSca("sc_integr")) _
                                        & " AND sc_numpar = " & drwSca("sc_numpar").ToString).Length > 0 Then
                            drwSca.Delete()
                        End If
                    Next
                End If

            End If

            ' Committing removes the rows marked as deleted above before columns are added and the
            ' checks below run on the remaining rows.
            dsTmp.AcceptChanges()

            ' Recupero da Prima Nota le scadenze che hanno flag di ritenuta
            ' Aggiungo a dsTmp un campo: Esiste o no scadenza in ritenute ? (xx_ritenut > 0 vuol dire si)
            dsTmp.Tables("SCADEN").Columns.Add("xx_ritenut", GetType(System.Int32))
            If Not oCldPrin.CheckScadenInRitenut(strDittaCorrente, dsTmp.Tables("SCADEN")) Then
                Exit Function
            End If
            ' When the company does not integrate withholding tax with accounting, the user
            ' chooses whether to keep such items. Only the answer "NO" deletes them; any other
            ' answer keeps them.
            If Not bRitenute Then ' se ditta non gestisce le ritenute
                drwTmp = dsTmp.Tables("SCADEN").Select("xx_ritenut > 0")
                If drwTmp.Length > 0 Then
                    NTSEvent = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 130928459189956300, "" _
                        & "Attenzione!" & vbCrLf _
                        & "Esistono delle scadenze collegate all'archivio ritenute" & vbCrLf _
                        & "e la gestione ritenute non è integrata con la contabilità" & vbCrLf _
                        & "(vedi anagrafica ditta)." & vbCrLf _
                        & vbCrLf _
                        & "Premendo 'Sì' saranno mantenute le scadenze di tipo 'Professionista'" & vbCrLf _
                        & "   (N.B.: In fase di saldo scadenza non sarà rilevata la ritenuta)" & vbCrLf _
                        & vbCrLf _
                        & "Premendo 'No' saranno scartate."))
                    ThrowRemoteEvent(NTSEvent)
                    If NTSEvent.RetValue = "NO" Then
                        For i = 0 To drwTmp.Length - 1
                            drwTmp(i).Delete()
                        Next
                    End If
                End If
            End If
            dsTmp.AcceptChanges()

            ' Durante l'inserimento da zoom scadenziario NON DEVO fare in modo che si leghino a IVA ad esigibilità differita
            ' Quindi caso mai, gli escludo dallo scadenziario da presentare.
            If dttTabcauc.Rows.Count = 0 OrElse dttTabcauc.Rows(0)("tb_tipmov").ToString <> "Q" Then
                ' Aggiungo a dsTmp un campo: Esiste o no scadenza in esigibilità differita ? (xx_ivadiff <> 0 vuol dire si)
                dsTmp.Tables("SCADEN").Columns.Add("xx_ivadiff", GetType(System.Int32))
                If Not oCldPrin.CheckScadenInIvadiff(strDittaCorrente, dsTmp.Tables("SCADEN")) Then
                    Exit Function
                End If
                If dttTabcauc.Rows.Count = 0 Then
                    ' caso protetto in EseguiPostitAutomatici
                Else
                    drwTmp = dsTmp.Tables("SCADEN").Select("xx_ivadiff <> 0")
                    If drwTmp.Length > 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 129115920097080078, "Esistono delle scadenze collegate a documenti emessi/ricevuti con IVA ad esegibilità differita: verranno rimosse dall'elenco delle scadenze aperte." & vbCrLf & "Per poterle saldare indicare PRIMA una causale di 'saldo fatture ad esigibilità differita'")))
                        For i = 0 To drwTmp.Length - 1
                            drwTmp(i).Delete()
                        Next
                    End If
                End If
                dsTmp.AcceptChanges()
            Else
                ' Se non sono in modalità 'importo fatture ad esigibilità differita', allora l'array xx_ivadiff non mi interessa e non lo metto neanche
            End If

            ' An empty final table is reported as an error and the dataset is emptied, so the
            ' function returns False with a message.
            If dsTmp.Tables("SCADEN").Rows.Count = 0 Then
                strErr = oApp.Tr(Me, 128092081992868340, "Nessuna scadenza trovata/aggiunta con i filtri impostati")
                dsTmp.Clear()
            Else
                Return True
            End If

        Catch ex As Exception
            ' Depending on GestErrorCallThrow, the formatted error is either thrown as an
            ' NTSException or sent to the UI as an event. In the second case the function returns
            ' False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function

End Class
