' Opens a journal registration and first resets the state left by the previous one. ResetVar
' zeroes the per-registration fields and rereads two options. The short Apri overload forwards to
' the full one, which can hand the call to a custom class. Otherwise it checks module masks and
' loads the entry through oCldPrin.Apri, which also returns a new number when none is given. It
' then derives header, VAT, sign and CAUCSET-row fields from PRINOT, MOVIVA, CAUCSET and
' dttTabcauc, and fills default values. Last, it publishes the dataset as dsShared, wires
' column-change handlers, accepts changes, snapshots MOVIVA and calls Apri_Pers.
Option Strict Off
Option Explicit On

Partial Public Class CLECGPRIN
    Inherits CLE__BASN
    '------------------------------------------------------------------------------------------------------------------------
    Public Overridable Function ResetVar() As Boolean
        ' Apri calls this before reading any entry and stops if it returns False. Each field here
        ' is overwritten later by Apri only when the entry exists, so a new registration keeps
        ' these defaults.
        Try

            ' Both options are reread on every reset, so a changed setting applies from the next
            ' opening. With Option Strict Off, the returned value is converted implicitly into the
            ' Boolean fields.
            bRegIvaProponiControp = oCldPrin.GetSettingBus("BSCGPRIN", "OPZIONI", ".", "RegIvaProponiControp", "-1", " ", "-1")

            bRegIvaContropRiga1 = oCldPrin.GetSettingBus("BSCGPRIN", "OPZIONI", ".", "RegIvaContropRiga1", "-1", " ", "-1")

            ' dsShared is Nothing before the first Apri, hence the check. Only its tables are
            ' emptied, and the reference stays until Apri assigns the new dataset.
            If Not dsShared Is Nothing Then
                dsShared.Tables.Clear()
            End If
            lContoCF = 0
            strContoCF = ""
            lNumdoc = 0
            ' The alphanumeric series fields here and below reset to a single space rather than an
            ' empty string; bConfnumdoc is the one flag that resets to True.
            strAlfDoc = " "
            strDatdoc = ""
            strDescr = ""
            dTotDoc = 0
            dTotdocval = 0
            bForzaProt1 = False
            bForzaProt2 = False
            bConfnumdoc = True
            bNew = False
            bOpen = False
            bRegNonModifCanc = False

            bRegsubollato = False
            bBloccaIva = False
            bSeqObbl = False

            nValuta = 0
            dCambio = 0
            nAnnpar = 0
            strAlfpar = " "
            lNumpar = 0
            nCodCcos = 0
            nAnnDic = 0
            lNumDic = 0
            ' The table is emptied in place rather than replaced, and the same object is passed to
            ' oCldPrin.Apri, whose contents Apri then reads as the causale row.
            dttTabcauc.Clear()
            nCodCaucOpen = 0
            ' -1 means no CAUCSET row has been matched for the last entry row; Apri recomputes it
            ' only for existing entries.
            nLastarSet = -1

            ' Clears slots 0 to 10 of nCodIvaOk, so the array must hold at least 11 elements; Apri
            ' later passes it to GetNotaCredIEDCodIvaAllowed.
            For i As Integer = 0 To 10
                nCodIvaOk(i) = 0
            Next

            ' A value of -1 survives the reset, and Apri then skips deriving nIvaDiff from the
            ' causale; every other value goes back to 0.
            If nIvaDiff <> -1 Then
                'Workaround per assicurarsi che ogni volta che si esce
                'dalla prima nota ivadiff sia resettato correttamente
                nIvaDiff = 0
            End If
            strIvadifDatregr = ""
            lIvadifNumregr = 0
            lIvadifRigaregr = 0

            bRegistrazIva = False
            strTregiva1 = " "
            nRegiva1 = 0
            lCurContiva1 = 0
            strSegnoContiva1 = ""
            strAlfpro1 = " "
            nNumpro1 = 0
            strTregiva2 = " "
            nRegiva2 = 0
            lCurContiva2 = 0
            strSegnoContiva2 = ""
            strAlfpro2 = " "
            nNumpro2 = 0
            strDesCurContiva2 = ""
            strObbddoc = "N"
            strObbndoc = "N"
            strObbnpro = "N"
            nVerDocIva = 0
            bNoGiroContiSospesi = False
            dTotRitenuta770 = 0
            dTotRitenutaProf = 0
            dTotEnasarco = 0
            dTotContrpercip = 0
            bForfettario = False

            strMargine = "N"
            strTipsogContoCf = "N"
            nCsrigaCF = 0
            nCsrigaOpen = 0
            nCodatti = 0
            bTestSerieFatt = False

            nTipoTestProt = 0
            dTiporelProtNum = 0
            strSerieProt1 = " "
            strSerieProt2 = " "
            strSerieProt3 = " "

            nTipoTestProt2 = 0
            dTiporelProtNum2 = 0
            strSerieProt21 = " "
            strSerieProt22 = " "
            strSerieProt23 = " "
            nOldtregiva = 0
            gnCrighe = 0
            gnCrigheiva = 0
            bAutotrasp = False
            strTipoLiqui = "M"

            bCa2 = False

            ' Empties the MOVIVA snapshot that Apri retakes at the end of a successful opening.
            dttMovivaApri.Clear() : dttMovivaApri.AcceptChanges()

            Return True
        Catch Exc As System.Exception
            ' When GestErrorCallThrow is false, the error is only raised as an event and the
            ' function ends returning the Boolean default, False, which makes Apri stop.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exc, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Exc, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    Public Overridable Function Apri(ByVal strDataReg As String, ByRef lNumreg As Integer, _
                  ByVal bTestaPnInt As Boolean, _
                  ByVal lModuliAbilitatiDitta As Integer, ByVal lModuliExAbilitatiDitta As Integer, _
                  ByVal strEscomp As String, _
                  ByRef dsPrin As DataSet, _
                  ByRef bCausale99 As Boolean, ByRef nEscomp As Integer) As Boolean
        Try

            ' Passes 0 as supplementary modules, so bit 128 is never seen and bCa2 stays False as
            ' ResetVar left it. The ByRef arguments flow back to the caller through this call.
            Apri = Apri(strDataReg, lNumreg, bTestaPnInt, _
               lModuliAbilitatiDitta, lModuliExAbilitatiDitta, _
               strEscomp, _
               dsPrin, bCausale99, nEscomp, 0)

        Catch Exc As System.Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exc, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Exc, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    Public Overridable Function Apri(ByVal strDataReg As String, ByRef lNumreg As Integer, _
                  ByVal bTestaPnInt As Boolean, _
                  ByVal lModuliAbilitatiDitta As Integer, ByVal lModuliExAbilitatiDitta As Integer, _
                  ByVal strEscomp As String, _
                  ByRef dsPrin As DataSet, _
                  ByRef bCausale99 As Boolean, ByRef nEscomp As Integer, _
                  ByVal lModuliSupAbilitatiDitta As Integer) As Boolean

        ' If a custom class handles the call, the ByRef outputs are copied back by position (1
        ' lNumreg, 6 dsPrin, 7 bCausale99, 8 nEscomp) and its result is returned. Those indexes
        ' must follow the order of ALArgs.
        If CustomClass Then
            Dim ALArgs As New ArrayList(New Object() {strDataReg, lNumreg, bTestaPnInt, lModuliAbilitatiDitta, lModuliExAbilitatiDitta, strEscomp, _
                              dsPrin, bCausale99, nEscomp, lModuliSupAbilitatiDitta})
            Dim retValue As Object = Nothing
            If CheckInvokeCustomFunction(CustomClass, Me, Reflection.MethodBase.GetCurrentMethod, ALArgs, retValue) Then
                lNumreg = NTSCInt(ALArgs(1))
                dsPrin = ALArgs(6)
                bCausale99 = ALArgs(7)
                nEscomp = NTSCInt(ALArgs(8))
                Return retValue
            End If
        End If

        Dim bRc As Boolean = False

        Dim adrIva() As System.Data.DataRow
        Dim dttAppoggio As DataTable
        Dim i As Integer = 0
        ' dttAppoggio is a scratch table reused by two ValCodiceDb lookups and cleared after each.
        dttAppoggio = New DataTable

        Dim strImpBollo As String = ""


        Try

            lModuliAbilitatiDitt = lModuliAbilitatiDitta
            lModuliExAbilitatiDitt = lModuliExAbilitatiDitta
            strDatreg = strDataReg

            ' Professional firms need bit 8192 in the extra-modules mask: a mask of 8192 passes,
            ' while 4096 is refused with a message and False.
            If bProfessionista Then
                If Not CBool(lModuliExAbilitatiDitta And 8192) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127977616460120528, "Attenzione: non è possibile utilizzare questo programma con ditte di tipo PROFESSIONISTA in quanto non fa parte di uno dei moduli acquistati/abilitati!")))
                    Return False
                End If
            End If


            ' The reset must come before the bit 128 test, because ResetVar sets bCa2 back to
            ' False.
            If Not ResetVar() Then Return False

            ' Any mask containing bit 128 enables bCa2; for example, 130 (128 + 2) does.
            If (lModuliSupAbilitatiDitta And 128) <> 0 Then
                bCa2 = True
            End If

            ' Zero means a new registration. Only then is TestEscomp called with True here, and a
            ' first dttTabesco row with tb_gestcadp "N" (any case) turns bCa2 off again even when
            ' bit 128 was set.
            If lNumreg = 0 Then 'Nuova registrazione
                If Not TestEscomp(nEscomp, strDatreg, lNumreg, True, strEscomp) Then
                    Return False
                Else
                    If dttTabesco.Rows.Count > 0 Then
                        If NTSCStr(dttTabesco.Rows(0).Item("tb_gestcadp")).ToUpper = "N" Then
                            bCa2 = False
                        End If
                    End If

                End If
            End If

            ' Apre la PRIMANOTA - PRINOT

            If nCodpagAcconti = -1 Then nCodpagAcconti = oCldPrin.GetCodpagAcconti()

            ' Fields passed here, such as bRegistrazIva, strTregiva1/2, nRegiva1/2 and dttTabcauc,
            ' are read right after this call, so every derivation below depends on it running
            ' first.
            bRc = oCldPrin.Apri(strDittaCorrente, strDatreg, lNumreg, strPnint, _
            bTestaPnInt, _
            dsPrin, _
            lModuliAbilitatiDitta, bGestRatei, bProfessionista, bRitenute, bCespiti, bRegistrazIva, _
            bGiroAutom, bAutoDoubleIvaSTD, bCausaleSpecifica, _
            dttTabcauc, nEscomp, bRegNonModifCanc, _
            strTregiva1, nRegiva1, strAlfpro1, nNumpro1, strTregiva2, nRegiva2, _
            strAlfpro2, nNumpro2, bCausale99, strImpBollo, bCa2, _
            lIIttproesebappo, _
            lIItttasks)


            ' On failure strImpBollo may carry a message, which is shown only when non-empty
            ' before leaving with False.
            If Not bRc Then
                If strImpBollo <> "" Then
                    ThrowRemoteEvent(New NTSEventArgs("", strImpBollo))
                End If
                Return False ' Registrazione inesistente o errore (da uscire)...
            End If

            ' An existing number that returns no PRINOT rows is reported as a nonexistent
            ' registration.
            If lNumreg > 0 And dsPrin.Tables("PRINOT").Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127972775388906250, "Registrazione inesistente")))
                Return False ' non ci sono dati 
            End If

            'se doc esistente, verifica abilitazione codice attività dell'utente 
            If lNumreg > 0 And oApp.oGvar.bGestAccconf Then
                ' With access configuration active, the user needs "VIS" permission for the
                ' causale of the first PRINOT row.
                If Not oCleComm.AccconfCheck(dttAccconf, "VIS", strDittaCorrente _
                                     , "1", "", 0, 0, 0, NTSCInt(dsPrin.Tables("PRINOT").Rows(0).Item("pn_causale"))) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129542678504814453, _
                  "Utente non abilitato a visualizzare documenti con causale |'" & _
                  NTSCInt(dsPrin.Tables("PRINOT").Rows(0).Item("pn_causale")).ToString & "'|")))
                    Return False
                End If
            End If

            ' Looks up ANAZIVA for the year of the registration date as a string; nVerDocIva stays
            ' 0 when no row is found.
            oCldPrin.ValCodiceDb(CStr(NTSCDate(strDatreg).Year), strDittaCorrente, "ANAZIVA", "N", , dttAppoggio)
            If dttAppoggio.Rows.Count > 0 Then
                nVerDocIva = NTSCInt(dttAppoggio.Rows(0).Item("ai_verdociva"))
            End If
            dttAppoggio.Clear()

            ' Starts from the standard setting; causale type "E" turns it off below.
            bAutoDoubleIva = bAutoDoubleIvaSTD

            ' A new registration receives its number only after oCldPrin.Apri has succeeded, and
            ' the number goes back to the caller through ByRef lNumreg.
            If lNumreg = 0 Then
                'Nuova registrazione -> Richiesta nuovo numero registrazione
                lNumreg = oCldPrin.LegAggRegcDitt(strDittaCorrente, strDatreg)
            Else
                'Registrazione aperta -> Settaggio variabili  

                nCodCaucOpen = NTSCInt(dsPrin.Tables("PRINOT").Rows(0).Item("pn_causale"))

            End If

            ' Leggi dati globali

            If dsPrin.Tables("PRINOT").Rows.Count > 0 Then
                ' Takes pn_riga of the last PRINOT row as the line counter, which relies on the
                ' rows being ordered by line.
                gnCrighe = NTSCInt(dsPrin.Tables("PRINOT").Rows(dsPrin.Tables("PRINOT").Rows.Count - 1).Item("pn_riga"))

                strDescr = dsPrin.Tables("PRINOT").Rows(0).Item("pn_descr").ToString

                nCodCcos = NTSCInt(dsPrin.Tables("PRINOT").Rows(0).Item("pn_codccos"))

                nCsrigaOpen = NTSCInt(dsPrin.Tables("PRINOT").Rows(0).Item("pn_csriga")) 'serve per la validazione della configurazione del parametro 12 della primanota  

                'setta il flag bSeqObbl se la sequenza delle righe è obbligatoria
                If dttTabcauc.Rows(0).Item("tb_seqobb").ToString = "S" Then
                    ' When the causale requires a sequence, bSeqObbl is set only if the first row
                    ' carries a nonzero pn_csriga, since the enclosing block already guarantees
                    ' rows exist.
                    If dsPrin.Tables("PRINOT").Rows.Count > 0 Then
                        If NTSCInt(dsPrin.Tables("PRINOT").Rows(0).Item("pn_csriga")) <> 0 Then
                            bSeqObbl = True
                        End If
                    Else
                        bSeqObbl = True
                    End If
                End If

                If dttTabcauc.Rows(0).Item("tb_tipmov").ToString = "E" Then
                    'Nota di credito IC Estero
                    bAutoDoubleIva = False
                End If

                bNew = False
                bOpen = True

                ' A second TestEscomp, with False, runs for existing entries once lNumreg is
                ' known; failure stops the opening.
                If Not TestEscomp(nEscomp, strDatreg, lNumreg, False, strEscomp) Then Return False

                nValuta = NTSCInt(dsPrin.Tables("PRINOT").Rows(0).Item("pn_codvalu"))
                dCambio = NTSCDec(dsPrin.Tables("PRINOT").Rows(0).Item("pn_cambio"))

                'Leggi Globali Doc 
                If bRegistrazIva = True Then

                    lContoCF = NTSCInt(dsPrin.Tables("PRINOT").Rows(0).Item("pn_conto"))

                    lNumdoc = NTSCInt(dsPrin.Tables("PRINOT").Rows(0).Item("pn_numdoc"))

                    strAlfDoc = dsPrin.Tables("PRINOT").Rows(0).Item("pn_alfdoc").ToString

                    ' pn_datdoc becomes a short date string in the current culture's format.
                    strDatdoc = NTSCDate(dsPrin.Tables("PRINOT").Rows(0).Item("pn_datdoc")).ToShortDateString

                    'Legge Dati conto Iva facendo sempre ricerca per conto della contropartita
                    If NTSCStr(dttTabcauc.Rows(0).Item("tb_contiva")) = "" Then
                        ' With no VAT account on the causale, both current VAT accounts are 0 with
                        ' signs D and A, so the checks below refuse the entry whenever a register
                        ' type is set.
                        lCurContiva1 = 0
                        strSegnoContiva1 = "D"
                        lCurContiva2 = 0
                        strDesCurContiva2 = ""
                        strSegnoContiva2 = "A"

                    Else
                        strSegnoContiva1 = dttTabcauc.Rows(0).Item("tb_segnoiva").ToString
                        strSegnoContiva2 = dttTabcauc.Rows(0).Item("tb_segnoiva2").ToString
                        ' Each VAT account is resolved from the causale's counterpart and account
                        ' pair. The second account's description is loaded only when that account
                        ' is found.
                        lCurContiva1 = oCldPrin.TrovaContoDaContrEConto(strDittaCorrente, _
                                                 NTSCInt(dttTabcauc.Rows(0).Item("tb_ccontriva")), _
                                                 NTSCInt(dttTabcauc.Rows(0).Item("tb_contiva")))
                        lCurContiva2 = oCldPrin.TrovaContoDaContrEConto(strDittaCorrente, _
                                                 NTSCInt(dttTabcauc.Rows(0).Item("tb_ccontriva2")), _
                                                 NTSCInt(dttTabcauc.Rows(0).Item("tb_contiva2")))
                        If lCurContiva2 <> 0 Then oCldPrin.ValCodiceDb(lCurContiva2.ToString, strDittaCorrente, "ANAGRA", "N", strDesCurContiva2)

                    End If


                    'prende il primo numero riga disponibile 
                    adrIva = dsPrin.Tables("MOVIVA").Select("mi_riga <> 0", "mi_riga DESC")
                    If adrIva.Length > 0 Then
                        gnCrigheiva = NTSCInt(adrIva(0).Item("mi_riga"))
                    End If

                    'Prende il numero partita
                    lNumpar = NTSCInt(dsPrin.Tables("PRINOT").Rows(0).Item("pn_numpar"))

                    strAlfpar = dsPrin.Tables("PRINOT").Rows(0).Item("pn_alfpar").ToString

                    nAnnpar = NTSCInt(dsPrin.Tables("PRINOT").Rows(0).Item("pn_annpar"))

                    ' Every MOVIVA row is marked "D" in mi_prodef.
                    If bRegsubollato Then
                        'Setta bollato a "Non Bollato"
                        For i = 0 To dsPrin.Tables("MOVIVA").Rows.Count - 1
                            dsPrin.Tables("MOVIVA").Rows(i).Item("mi_prodef") = "D"
                        Next
                    End If
                Else
                    ' Without a VAT registration, the partita comes from lNumdoc and strAlfDoc,
                    ' which this method does not load and so keep their reset values, 0 and " ",
                    ' with the registration year.
                    lNumpar = lNumdoc
                    strAlfpar = strAlfDoc
                    nAnnpar = NTSCDate(strDatreg).Year
                End If

                ' A non-blank register type without a resolved VAT account stops the opening with
                ' False.
                If lCurContiva1 = 0 And Not strTregiva1.Trim() = "" Then
                    ThrowRemoteEvent(New NTSEventArgs("", _
                            oApp.Tr(Me, 128759030805400000, "Attenzione: non è stato possibile ottenere il sottoconto IVA per il registro numero 1!")))
                    Return False
                End If
                If lCurContiva2 = 0 And Not strTregiva2.Trim() = "" Then
                    ThrowRemoteEvent(New NTSEventArgs("", _
                            oApp.Tr(Me, 128759030869516000, "Attenzione: non è stato possibile ottenere il sottoconto IVA per il registro numero 2!")))
                    Return False
                End If

                ' Only when nIvaDiff is not -1: tb_tipmov "O" gives 1 and "Q" gives 2, while any
                ' other type keeps the 0 set by ResetVar.
                If nIvaDiff <> -1 Then
                    'Se non è stato già impostato, lo setto a seconda della causale: "Normale", "Differita", "Immediata"
                    Dim strTipmov As String = dttTabcauc.Rows(0).Item("tb_tipmov").ToString
                    If strTipmov = "O" Then nIvaDiff = 1
                    If strTipmov = "Q" Then nIvaDiff = 2
                End If

                If (nIvaDiff = 2) Then

                    'INIZIO GESTIONE NOTA CREDITO PER SCAMBIO IVA

                    'RICEZIONE NotaC: Memorizza pn_ieddatregr, pn_iednumregr, pn_iedrigaregr da dsPrin per le note credito su STI inviato
                    With dsPrin.Tables("PRINOT").Rows(0)
                        ' A DBNull date becomes an empty string, and the number and line go
                        ' through NTSCInt.
                        strIvadifDatregr = IIf(.Item("pn_ieddatregr").Equals(DBNull.Value), "", .Item("pn_ieddatregr").ToString).ToString
                        lIvadifNumregr = NTSCInt(.Item("pn_iednumregr"))
                        lIvadifRigaregr = NTSCInt(.Item("pn_iedrigaregr"))
                    End With

                    ' The VAT codes are checked only when the entry links to another registration
                    ' (nonzero number); a refusal ends the opening with False.
                    If lIvadifNumregr <> 0 Then
                        'Controllo che il codice Iva sia Ok
                        If Not oCldPrin.GetNotaCredIEDCodIvaAllowed(strDittaCorrente, strIvadifDatregr, lIvadifNumregr, nCodIvaOk) Then
                            Return False
                        End If
                    End If

                    'FINE GESTIONE NOTA CREDITO PER SCAMBIO IVA
                End If

                If nIvaDiff = 1 Then
                    ' For type 1 only, bBloccaIva takes the result of IsFatturaIEDInc for this
                    ' registration.
                    bBloccaIva = oCldPrin.IsFatturaIEDInc(strDittaCorrente, strDatreg, lNumreg)
                End If


                ' leggo il segno del conto clienti togliendo eventuali caratteri di segno DARE/AVERE
                strSegnoContoCf = dsPrin.Tables("PRINOT").Rows(0).Item("pn_darave").ToString
                ' "B" maps to "A" and "E" to "D"; every other value is kept as read.
                If strSegnoContoCf = "B" Then
                    strSegnoContoCf = "A"
                End If
                If strSegnoContoCf = "E" Then
                    strSegnoContoCf = "D"
                End If

                strTipsogContoCf = dsPrin.Tables("PRINOT").Rows(0).Item("xx_tpsogiva").ToString
                strTipoContoCf = dsPrin.Tables("PRINOT").Rows(0).Item("xx_tipo").ToString

                strPartiteCF = dsPrin.Tables("PRINOT").Rows(0).Item("pn_partite").ToString
                strScadenCF = dsPrin.Tables("PRINOT").Rows(0).Item("pn_scadenz").ToString
                ' cerco la riga del conto cliente
                nCsrigaCF = 0
                ' Finds the CAUCSET row whose cs_riga equals the first entry row's pn_csriga,
                ' ignoring 0. Setting i to 199 ends the loop, keeping the first match, and
                ' nCsrigaCF stays 0 without one. Rows are read up to index 199 until a match, so
                ' CAUCSET must hold that many. Example: pn_csriga 5 found at index 4 gives 4.
                For i = 0 To 199
                    If NTSCInt(dsPrin.Tables("CAUCSET").Rows(i).Item("cs_riga")) = NTSCInt(dsPrin.Tables("PRINOT").Rows(0).Item("pn_csriga")) _
                    And Not NTSCInt(dsPrin.Tables("CAUCSET").Rows(i).Item("cs_riga")) = 0 Then
                        nCsrigaCF = i
                        i = 199
                    End If
                Next

                ' These causale flags are read only for existing entries; a new registration keeps
                ' the ResetVar defaults ("N" for the three obligations).
                strObbddoc = dttTabcauc.Rows(0).Item("tb_obbddoc").ToString
                strObbndoc = dttTabcauc.Rows(0).Item("tb_obbndoc").ToString
                strObbnpro = dttTabcauc.Rows(0).Item("tb_obbnpro").ToString
                strGestdtciva = dttTabcauc.Rows(0).Item("tb_gestdtciva").ToString
                strTipoDocIva = dttTabcauc.Rows(0).Item("tb_tdociva").ToString

                nAnnDic = NTSCInt(dsPrin.Tables("PRINOT").Rows(0).Item("pn_dianno"))
                lNumDic = NTSCInt(dsPrin.Tables("PRINOT").Rows(0).Item("pn_dinumero"))


                'forza a SI l'obbligatorietà se prot iva è SI (adesso non siimposta più su db quando si va in ins la obbligatorietà, le righe iva esistono solo con obbligo )
                If bRegistrazIva Then strObbddoc = "S"
                ' For a VAT registration the document date is always required, and a required
                ' document number also makes the protocol number required.
                If bRegistrazIva And strObbndoc = "S" Then strObbnpro = "S"

                ' Same scan for the last entry row, but here a cs_riga of 0 can also match; Exit
                ' For keeps the first hit, and -1 remains if none matches.
                nLastarSet = -1
                If dsPrin.Tables("PRINOT").Rows.Count > 0 Then
                    For i = 0 To 199
                        If NTSCInt(dsPrin.Tables("CAUCSET").Rows(i).Item("cs_riga")) = NTSCInt(dsPrin.Tables("PRINOT").Rows(dsPrin.Tables("PRINOT").Rows.Count - 1).Item("pn_csriga")) Then
                            nLastarSet = i
                            Exit For
                        End If
                    Next
                End If

            Else
                ' No PRINOT rows at all means a new registration.
                bNew = True
                bOpen = False

            End If

            ' Totali Iva, Totale Doc, Ritenuta, Rivalsa
            CalcolaTotGriIVA(dsPrin)

            'Ricercare GestPunto come specifica di ditta e di config doc
            strGestPunto = "NO"
            ' The base value is "NO", or "PA" with bGestPunto. An ANADITACE row for the fiscal
            ' year with ae_stutpass "S" then turns "NO" into "AS" and "PA" into "SI".
            If bGestPunto Then
                strGestPunto = "PA"
            End If

            oCldPrin.ValCodiceDb(CStr(nEscomp), strDittaCorrente, "ANADITACE", "S", , dttAppoggio)
            If dttAppoggio.Rows.Count > 0 Then
                If dttAppoggio.Rows(0).Item("ae_stutpass").ToString = "S" Then
                    If strGestPunto = "NO" Then
                        strGestPunto = "AS"
                    End If
                    If strGestPunto = "PA" Then
                        strGestPunto = "SI"
                    End If
                End If
            End If
            dttAppoggio.Clear()

            ' "PRINOT", "MOVIVA", "SCADEN" , "PRIANA", "PRIANA2", "MOVUSAT", "PRFATT", "PRINCPAG", "RITENUT", "MOVCESP"

            oCldPrin.SetTableDefaultValueFromDB("PRINOT", dsPrin)
            oCldPrin.SetTableDefaultValueFromDB("MOVIVA", dsPrin)
            oCldPrin.SetTableDefaultValueFromDB("SCADEN", dsPrin)

            ' PRIANA and PRIANA2 are filled only if the dataset has them; the other tables are
            ' passed by name.
            If dsPrin.Tables.Contains("PRIANA") Then oCldPrin.SetTableDefaultValueFromDB("PRIANA", dsPrin)
            If dsPrin.Tables.Contains("PRIANA2") Then oCldPrin.SetTableDefaultValueFromDB("PRIANA2", dsPrin)

            oCldPrin.SetTableDefaultValueFromDB("MOVUSAT", dsPrin)
            oCldPrin.SetTableDefaultValueFromDB("PRFATT", dsPrin)
            oCldPrin.SetTableDefaultValueFromDB("PRINCPAG", dsPrin)
            oCldPrin.SetTableDefaultValueFromDB("RITENUT", dsPrin)
            oCldPrin.SetTableDefaultValueFromDB("PAGCOMP", dsPrin)
            oCldPrin.SetTableDefaultValueFromDB("MOVCESP", dsPrin)

            ' These two run after the database defaults for the same tables.
            SetDefaultValuePRINOT(dsPrin)
            SetDefaultValueMOVIVA(dsPrin)

            ' Dataset Globale
            dsShared = dsPrin

            ' From here on, column edits in MOVIVA and PRINOT of the shared dataset trigger the
            ' Before/After handlers.
            AddHandler dsShared.Tables("MOVIVA").ColumnChanging, AddressOf BeforeColUpdate_MOVIVA
            AddHandler dsShared.Tables("MOVIVA").ColumnChanged, AddressOf AfterColUpdate_MOVIVA
            AddHandler dsShared.Tables("PRINOT").ColumnChanging, AddressOf BeforeColUpdate_PRINOT
            AddHandler dsShared.Tables("PRINOT").ColumnChanged, AddressOf AfterColUpdate_PRINOT

            ' Accept Changes
            dsShared.AcceptChanges()
            ' Accepting after defaults and handlers makes the opened state count as unchanged, and
            ' the change flag is cleared to match.
            bPrinHasChanges = False

            'Copia MOVIVA che serve per pn_flagstar

            dttMovivaApri.Clear()
            ' Copy makes an independent table, so later edits to MOVIVA leave this snapshot of the
            ' opened state unchanged.
            dttMovivaApri = dsShared.Tables("MOVIVA").Copy()

            ' Keeps the final number, new or existing, in the field.
            lNumeroReg = lNumreg

            ' The custom hook runs last with the same arguments. When it returns False, Apri
            ' returns False even though the dataset is already shared and wired.
            If Not Apri_Pers(strDataReg, lNumreg, bTestaPnInt, lModuliAbilitatiDitta, _
                lModuliExAbilitatiDitta, strEscomp, dsPrin, bCausale99, nEscomp, lModuliSupAbilitatiDitta) Then Return False

            Return True

        Catch Exc As System.Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exc, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Exc, Me, , oApp.InfoError)))
            End If
        End Try
    End Function

End Class
