' Loads a company's general-ledger settings into class fields and checks the accounting exercise
' of a journal entry against them. LeggiDatiDitta must run first: it reads the personalisation,
' company and asset tables plus business settings, and sets the fields, dttDitta and
' strDittaCorrente. ValidaEsComp and TestEscomp then read that shared state. TestEscomp also sets
' bRegNonModifCanc, nEscompCorr and the dttTabesco data for later use. Problems are reported to
' the client through ThrowRemoteEvent, and a False return tells the caller to stop.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLE__BASE_DB
Imports SytaVan.CLDCGPRIN
Imports SytaVan.CLECOMM
Imports SytaVan.CLP__PRIN

Partial Public Class CLECGPRIN
    Inherits CLE__BASN


    ''' <summary>
    ''' Returns True only when every required table is present. On error it either rethrows as
    ''' NTSException or raises a message and returns False. With Option Strict Off, the IIf results
    ''' and settings below are converted to Boolean and Integer implicitly.
    ''' </summary>
    Public Overridable Function LeggiDatiDitta(ByVal strDitta As String, ByRef dttOut As DataTable) As Boolean
        Dim dttAnadita As DataTable = New DataTable
        LeggiDatiDitta = False
        Dim lContrcontoIVA As Integer = 0
        Try

            'personalizzazioni contabilità generale
            bSaldaESpezzaAutScadenzaUnica = oCldPrin.GetSettingBusDitt(strDitta, "BSCGPRIN", "OPZIONI", ".", "SaldaESpezzaAutScadenzaUnica", "0", " ", "0")

            ' The general-ledger personalisation row with code "1" is required. The later read of
            ' the same table relies on this check to index Rows(0).
            oCldPrin.ValCodiceDb("1", strDitta, "TABPECG", "N", "", dttAnadita, "", "", "")
            If dttAnadita.Rows.Count = 0 Then
                Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 100000000000000000, "Non è stata configurata la tabella 'Personalizzazioni Contabilità Generale'. Impossibile continuare.")))
                Return False
            End If

            ' The split-payment IVA account comes from the table column when it exists, otherwise
            ' from business settings. In both cases a zero account falls back to resolving the
            ' counterpart code into an account.
            If dttAnadita.Columns.Contains("tb_contivasplit") Then

                lContoIVASplitPayment = NTSCInt(dttAnadita.Rows(0)("tb_contivasplit"))
                If lContoIVASplitPayment = 0 Then
                    lContrcontoIVA = NTSCInt(dttAnadita.Rows(0)("tb_contrivasplit"))
                    If lContrcontoIVA <> 0 Then
                        lContoIVASplitPayment = oCldPrin.TrovaContoDaCodcontr(strDitta, lContrcontoIVA)
                    End If
                End If
            Else
                lContoIVASplitPayment = NTSCInt(oCldPrin.GetSettingBus("BSCGPECG", "OPZIONI", ".", "ContoIVASplitPayment", "0", " ", "0"))
                If lContoIVASplitPayment = 0 Then
                    lContrcontoIVA = NTSCInt(oCldPrin.GetSettingBus("BSCGPECG", "OPZIONI", ".", "ContropIVASplitPayment", "0", " ", "0"))
                    If lContrcontoIVA <> 0 Then
                        lContoIVASplitPayment = oCldPrin.TrovaContoDaCodcontr(strDitta, lContrcontoIVA)
                    End If
                End If
            End If
            ' The same DataTable is reused for each lookup, so it is cleared between reads.
            dttAnadita.Clear()

            ' A configured account that is not found in ANAGRAS is reported and reset to zero with
            ' empty text, so later code sees no split-payment account.
            If lContoIVASplitPayment <> 0 Then
                If oCldPrin.ValCodiceDb(lContoIVASplitPayment.ToString(), strDitta, "ANAGRAS", "N", strContoIVASplitPayment, Nothing, "", "", "") = False Then
                    Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130655362099559423, "Attenzione: il conto/contropartita IVA split payment impostato in Personalizzazione CG è inesistente")))
                    lContoIVASplitPayment = 0
                    strContoIVASplitPayment = ""
                End If
            End If

            'IVA: visualizzazione conti e contropartite
            bIvaVisContoeIvaInContr = oCldPrin.GetSettingBus("BSCGPRIN", "OPZIONI", ".", "IvaVisContoeIvaInContr", "0", " ", "0")

            ' When IsBis() is true this option is forced off and a warning is raised instead of
            ' failing.
            If IsBis() And bIvaVisContoeIvaInContr = True Then
                bIvaVisContoeIvaInContr = False
                Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130548330166580644, "Con SBC l'opzione BSCGPRIN/OPZIONI/IvaVisContoeIvaInContr non può essere impostata a -1. Verrà ignorata")))
            End If

            'lettura prestabilita delle caratteristiche della ditta

            oCldPrin.ValCodiceDb(strDitta, strDitta, "TABANAZ", "S", "", dttOut, "", "", "")
            ' dttDitta refers to the same table returned to the caller, and TestEscomp later reads
            ' its first row.
            dttDitta = dttOut
            strCodpcon = dttDitta.Rows(0)("tb_azcodpcon").ToString
            ' Only professional companies keep suspended revenue and cost accounts. For the others
            ' both are zeroed here and never filled below.
            If dttOut.Rows(0)("tb_azprofes").ToString = "S" Then
                bProfessionista = True
            Else
                bProfessionista = False

                lContoRicSosp = 0
                lContoCostSosp = 0
            End If

            oCldPrin.ValCodiceDb(strDitta, strDitta, "ANADITAC", "S", "", dttAnadita, "", "", "")
            ' Every value except "N" counts as True.
            bRitenute = IIf(dttAnadita.Rows(0)("ac_percint").ToString = "N", False, True)
            nIvaDiff = NTSCInt(IIf(dttAnadita.Rows(0)("ac_gesived").ToString = "S", -1, 0))

            bGestRatei = IIf(dttAnadita.Rows(0)("ac_flrifboi").ToString = "S", True, False)

            bGestPunto = IIf(dttAnadita.Rows(0)("ac_cespint").ToString = "S", True, False)

            bGestStanziamenti = IIf(dttAnadita.Rows(0)("ac_geststanz").ToString = "S", True, False)

            bGestPrincomp = IIf(dttAnadita.Rows(0)("ac_gprincomp").ToString = "S", True, False)

            strTipoChiusure = dttAnadita.Rows(0)("ac_flgiobol").ToString

            ' The function's own result variable is used as a temporary flag here. It is False
            ' when ac_gestefcc is "S" and is only read further down to clear the CRB account,
            ' because the success path returns True explicitly.
            LeggiDatiDitta = IIf(dttAnadita.Rows(0)("ac_gestefcc").ToString = "S", False, True)

            dttAnadita.Clear()


            'flag per determinare se quanto salvare i dati dell'ammortamento in prima nota,
            'sulla base del campo in Personalizzazione Cespiti...
            bCespiti = False
            ' The bitwise And with the module mask is nonzero, and therefore true, only when that
            ' bit is set. The asset settings are read only in that case.
            If MyBase.ModuliDittaDitt(strDitta) And 256 Then
                oCldPrin.ValCodiceDb(strDitta, strDitta, "ANADITACS", "S", "", dttAnadita, "", "", "")
                If dttAnadita.Rows.Count > 0 Then
                    bCespiti = IIf(dttAnadita.Rows(0)("acs_cespint").ToString = "N", False, True)
                    If bCespiti = True Then
                        strTipoamcont = dttAnadita.Rows(0)("acs_tipoamcont").ToString
                    End If
                End If
                dttAnadita.Clear()
            End If

            bModDII = False
            If MyBase.ModuliSupDittaDitt(strDitta) And 2097152 Then
                bModDII = True
            End If

            dPercControlloImportoDich = NTSCDec(oCldPrin.GetSettingBus("OPZIONI", ".", ".", "Perc_Controllo_Importo_Dichiarazione", "0", " ", "0"))

            strDittaCorrente = strDitta

            'se abbiamo abilitato il flag dei cespiti in anagrafica ditta 
            'serve per gestire il campo dettagli reg. se beni cespiti
            'visto che se questo flag e' disabilitato non si vede il campo calcolatore...
            If bCespiti Then
                ' When assets are enabled, the asset personalisation row is mandatory. Without it,
                ' strRilevplus defaults to "V" and loading stops with False.
                oCldPrin.ValCodiceDb("1", strDitta, "TABPECE", "N", "", dttAnadita, "", "", "")
                If dttAnadita.Rows.Count > 0 Then
                    strRilevplus = dttAnadita.Rows(0)("tb_rilevplus").ToString
                Else
                    Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127994310393803750, "ATTENZIONE: Non esistono dati in 'Personalizzazione cespiti'." & ControlChars.NewLine & "Compilare la tabella prima di proseguire!")))
                    strRilevplus = "V"
                    Return False
                End If
                dttAnadita.Clear()
            End If

            lContoClientiCRB = 0
            oCldPrin.ValCodiceDb("1", strDitta, "TABPECG", "N", "", dttAnadita, "", "", "")
            If bProfessionista Then
                ' Each account is resolved from a counterpart and an account code taken from the
                ' personalisation row read again above.
                lContoClientiCRB = oCldPrin.TrovaContoDaContrEConto(strDittaCorrente, NTSCInt(dttAnadita.Rows(0)("tb_conclabpd")), NTSCInt(dttAnadita.Rows(0)("tb_conclrb")))
                lContoRicSosp = oCldPrin.TrovaContoDaContrEConto(strDittaCorrente, NTSCInt(dttAnadita.Rows(0)("tb_contrricsosp")), NTSCInt(dttAnadita.Rows(0)("tb_conricsosp")))
                lContoCostSosp = oCldPrin.TrovaContoDaContrEConto(strDittaCorrente, NTSCInt(dttAnadita.Rows(0)("tb_contrcossosp")), NTSCInt(dttAnadita.Rows(0)("tb_concossosp")))

                ' A professional company needs both suspended accounts. If either resolves to 0,
                ' loading fails.
                If lContoRicSosp = 0 Or lContoCostSosp = 0 Then
                    Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128740898467632000, "ATTENZIONE: in Personalizzazione contabilità generale non sono stati compilati i campi relativi a costi/ricavi sospesi. Essendo la ditta di tipo 'Professionista' l'informazione è obbligatoria.")))
                    Return False
                End If
            ElseIf ModuliSupDittaDitt(strDitta) And 2048 Then
                lContoClientiCRB = oCldPrin.TrovaContoDaContrEConto(strDittaCorrente, NTSCInt(dttAnadita.Rows(0)("tb_conclabpd")), NTSCInt(dttAnadita.Rows(0)("tb_conclrb")))
            End If
            ' Uses the ac_gestefcc flag computed earlier, so with "S" the CRB account is always
            ' zero.
            If Not LeggiDatiDitta Then lContoClientiCRB = 0

            'trovo ultima data di liquidazione F24 eseguita
            oCldPrin.GetUltimaLiquiInF24(strDittaCorrente, strDtLiquidef)

            ' The cast requires oCleComm to be a CLELBMENU. Any other type throws and ends in the
            ' error handler.
            Call CType(oCleComm, CLELBMENU).AccconfGetBlocchi(strDitta, "1", dttAccconf)

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Call ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Simple wrapper around bPrinHasChanges.
    ''' </summary>
    Property PrinIsChanged() As Boolean
        Get
            Return bPrinHasChanges
        End Get
        Set(ByVal Value As Boolean)
            bPrinHasChanges = Value
        End Set
    End Property

    ''' <summary>
    ''' A value of zero or less skips the lookup and is accepted. On an exception the result keeps
    ''' its default, False.
    ''' </summary>
    Public Overridable Function ValidaEsComp(ByVal nEscomp As Integer, ByRef strDesEscomp As String) As Boolean
        Try
            If nEscomp > 0 Then
                If Not oCldPrin.ValCodiceDb(nEscomp.ToString, strDittaCorrente, "TABESCO", "N", strDesEscomp, Nothing, "", "", "") Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127972619762343750, "Esercizio contabile |" & nEscomp.ToString & "| inesistente")))
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Call ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Validates the exercise and registration date for a new or existing entry. Failures either
    ''' return False (new entries, wrong password on insert) or set bRegNonModifCanc so an existing
    ''' entry stays read-only.
    ''' </summary>
    Public Overridable Function TestEscomp(ByVal nEscomp As Integer, ByVal strDatreg As String, ByVal lNumreg As Integer, ByVal bNewReg As Boolean, ByVal strEscomp As String) As Boolean
        Dim nPreceden As Integer = 0
        Dim msgDatpss As NTSEventArgs
        Dim strMessaggio As String = ""

        Try

            If bNewReg Then

                ' For "P", the company must be in double-exercise status ("S").
                Select Case strEscomp
                    Case "A"
                        If nEscomp = NTSCInt(dttDitta.Rows(0)("tb_escomp")) Then
                            nPreceden = 0
                        ElseIf nEscomp = NTSCInt(dttDitta.Rows(0)("tb_escompp")) Then
                            nPreceden = 0
                        End If
                        If nPreceden > 0 Then
                            If nPreceden < NTSCInt(dttDitta.Rows(0)("tb_escomp")) Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129017139857075750, "E' possibile inserire registrazioni solo con esercizio di competenza uguale o superiore a quello corrente o, se in doppio esercizio, uguale a quello precedente!")))
                                Return False
                            End If
                        End If

                    Case "P"
                        If dttDitta.Rows(0)("tb_azdoppes").ToString <> "S" Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129017136929732000, "Non è possibile inserire/modificare registrazioni nell'esercizio precedente in quanto in anagrafica ditta lo status non è impostato su 'doppio esercizio'.")))
                            Return False
                        End If
                End Select

            End If

            ' With status N or C only the current exercise is allowed, and with S the previous one
            ' too. A higher exercise passes only if AccettaEsercizioSuperiore is set. Example:
            ' with current 5 and previous 4 under S, exercise 6 needs the option, while 3 is
            ' rejected.
            Select Case dttDitta.Rows(0)("tb_azdoppes").ToString
                Case "N", "C"
                    If nEscomp <> NTSCInt(dttDitta.Rows(0)("tb_escomp")) Then
                        If nEscomp > NTSCInt(dttDitta.Rows(0)("tb_escomp")) And CType(oCldPrin.GetSettingBus("BSCGPRIN", "OPZIONI", ".", "AccettaEsercizioSuperiore", "0", " ", "0"), Boolean) Then
                        Else
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127972723219062500, "Possono essere inserite/modificate/cancellate solo registrazioni relative all'esercizio CORRENTE")))
                            ' A new entry is refused outright. An existing one may still be
                            ' opened, but is marked as not modifiable or deletable.
                            If bNewReg = True Then Return False
                            bRegNonModifCanc = True
                        End If
                    End If
                Case "S"
                    If nEscomp <> NTSCInt(dttDitta.Rows(0)("tb_escomp")) And nEscomp <> NTSCInt(dttDitta.Rows(0)("tb_escompp")) Then
                        If nEscomp > NTSCInt(dttDitta.Rows(0)("tb_escomp")) And CType(oCldPrin.GetSettingBus("BSCGPRIN", "OPZIONI", ".", "AccettaEsercizioSuperiore", "0", " ", "0"), Boolean) Then
                        Else
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127972724981875000, "Possono essere inserite/modificate/cancellate solo registrazioni relative all'esercizio CORRENTE o PRECEDENTE ")))
                            If bNewReg = True Then Return False
                            bRegNonModifCanc = True
                        End If
                    End If
            End Select

            ' Assumes the exercise exists in TABESCO, since Rows(0) is read without a count check.
            oCldPrin.ValCodiceDb(nEscomp.ToString, strDittaCorrente, "TABESCO", "N", "", dttTabesco, "", "", "")

            bSemplif = IIf(dttTabesco.Rows(0)("tb_aztipcont").ToString = "S", True, False)

            'se metodo forfettario
            bForfettario = IIf(dttTabesco.Rows(0)("tb_forfflge").ToString = "S", True, False)

            If bNewReg Then
                ' lNumreg is ByVal, so this affects only this call. A very high number makes the
                ' "same date and number not above the last printed" test fail, so a new entry
                ' dated on the last printed day is not blocked by that branch.
                lNumreg = 999999999

                If CDate(strDatreg) < NTSCDate(dttTabesco.Rows(0)("tb_dtineser")) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127972735662500000, "La data di registrazione non può essere inferiore alla data di inizio esercizio di competenza (|" & IntSetDate(dttTabesco.Rows(0)("tb_dtineser").ToString) & "|)")))
                    dttTabesco.Clear()
                    Return False
                End If

                ' Dates up to six months after the exercise end are accepted. Example: an end on
                ' the 31st of December allows dates up to the 30th of June, while anything later
                ' is rejected.
                If CDate(strDatreg) > DateAdd("m", 6, NTSCDate(dttTabesco.Rows(0)("tb_dtfieser"))) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127972736322500000, "La data di registrazione non può essere oltre 6 mesi dalla data di fine esercizio di competenza (|" & IntSetDate(dttTabesco.Rows(0)("tb_dtfieser").ToString) & "|)")))
                    dttTabesco.Clear()
                    Return False
                End If

                ' A date between the exercise end and that six-month limit needs explicit
                ' confirmation, and "NO" aborts.
                If CDate(strDatreg) > NTSCDate(dttTabesco.Rows(0)("tb_dtfieser")) Then
                    msgDatpss = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 127972737498906250, "Data non compresa nell'esercizio. Confermi ugualmente ? "))
                    ThrowRemoteEvent(msgDatpss)
                    If msgDatpss.RetValue = "NO" Then
                        dttTabesco.Clear()
                        Return False
                    End If
                End If
                strMessaggio = oApp.Tr(Me, 127972740411562500, "Libro giornale stampato fino a data successiva a quella indicata per la nuova registrazione. Digitare Password per forzare l'inserimento:")
            Else
                strMessaggio = oApp.Tr(Me, 127972740520468750, "Registrazione già stampata su libro giornale. Digitare Password per forzare modifica:")
            End If

            ' The printed-journal check runs only when strPnint is "N" and the entry is not
            ' already marked read-only.
            If strPnint = "N" And bRegNonModifCanc = False Then


                ' Non-current exercises, when strTipoChiusure is not "S", are compared with the
                ' tb_dtullgp/tb_rgullgp fields. All other cases use tb_dtullg/tb_rgullg.
                If strTipoChiusure <> "S" And nEscomp <> NTSCInt(dttDitta.Rows(0)("tb_escomp")) Then
                    ' And binds tighter than Or, so this reads as "date before last printed, or
                    ' same date with number up to the last printed". Example: last printed entry
                    ' 40 on that day means entry 40 prompts and entry 41 does not.
                    If CDate(NTSCDate(strDatreg)) < NTSCDate(dttDitta.Rows(0)("tb_dtullgp")) Or CDate(NTSCDate(strDatreg)) = NTSCDate(dttDitta.Rows(0)("tb_dtullgp")) And lNumreg <= NTSCInt(dttDitta.Rows(0)("tb_rgullgp")) Then
                        msgDatpss = New NTSEventArgs("INPUTPWD", strMessaggio)
                        ThrowRemoteEvent(msgDatpss)
                        ' The password comparison ignores case.
                        If strPassw.ToUpper() <> msgDatpss.RetValue.ToUpper() Then
                            ' With bOpen set, a wrong password only makes the entry read-only.
                            ' Otherwise the insertion is refused.
                            If bOpen Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759030657512000, "Password non corretta : modifica non consentita")))
                                bRegNonModifCanc = True
                            Else
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759030722408000, "Password non corretta : inserimento non consentito")))
                                Return False
                            End If
                        End If
                    End If
                Else
                    If CDate(NTSCDate(strDatreg)) < NTSCDate(dttDitta.Rows(0)("tb_dtullg")) Or CDate(NTSCDate(strDatreg)) = NTSCDate(dttDitta.Rows(0)("tb_dtullg")) And lNumreg <= NTSCInt(dttDitta.Rows(0)("tb_rgullg")) Then
                        msgDatpss = New NTSEventArgs("INPUTPWD", strMessaggio)
                        ThrowRemoteEvent(msgDatpss)
                        If strPassw.ToUpper() <> msgDatpss.RetValue.ToUpper() Then
                            If bNewReg = False Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127972746119843750, "Password non corretta : modifica non consentita")))
                                bRegNonModifCanc = True
                            Else
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128097825489733662, "Password non corretta : inserimento non consentito")))
                                Return False
                            End If
                        End If
                    End If
                End If

                If Not bNewReg Then
                    ' Only existing entries are checked against the stamped IVA registers, and the
                    ' result is kept in bRegsubollato.
                    bRegsubollato = oCldPrin.IsRegivaSuBollati(strDittaCorrente, dttDitta, strDatreg, lNumreg)
                End If

            End If

            ' The current exercise is recorded only when all checks pass. With read-only marking
            ' the method still reaches this point and returns True.
            nEscompCorr = nEscomp
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Call ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

End Class
