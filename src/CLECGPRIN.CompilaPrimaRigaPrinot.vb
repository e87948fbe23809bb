' Builds the single opening row of an accounting entry for the customer or supplier account and
' composes that row's description. CompilaPrimaRigaPrinot empties the caller's table, adds one row
' and fills it from class state: registration data, document totals, currency, the first
' dttTabcauc row and the CAUCSET row at index nCsrigaCF. It also reads rows already in the shared
' PRINOT table and calls ComponiDescaucCF for pn_descr. That class state must be set before the
' call. Errors either rethrow as NTSException or become a remote event, after which the methods
' return a fallback value.
Imports SytaVan.CLN__STD

Partial Public Class CLECGPRIN
    Inherits CLE__BASN
#Region "Parametri Elaborazione - Struttura Programma"


    '-----Tabella PRINOT

#End Region

#Region "Compilazione Prinot"

    ''' <summary>
    ''' Needs dttTprin to carry every PRINOT column set below, including the xx_ helper columns.
    ''' Returns True only after AcceptChanges. When errors are reported by event instead of thrown,
    ''' execution falls through to Return False.
    ''' </summary>
    Public Overridable Function CompilaPrimaRigaPrinot(ByRef dttTprin As DataTable) As Boolean

        'Compila la prima riga
        'di PRINOT
        '*-------------------------------------------------------------
        '* Parametri
        '* dttTprin -> Riga da modificare o aggiungere
        '*             della tabella PRINOT
        '*
        '* Ritorno 
        '*          True  -> Compilazione effettuata
        '*          False -> Errore compilazione
        '*-------------------------------------------------------------

        Dim dttTconto As New DataTable
        Dim drPrimaPrin As DataRow

        Try

            ' Clearing before adding guarantees that on success the table holds exactly this one
            ' row at index 0, and any rows passed in are discarded.
            dttTprin.Clear()
            dttTprin.Rows.Add(dttTprin.NewRow)

            drPrimaPrin = dttTprin.Rows(0)    'Verrà aggiunta una singola riga

            'Prima costruisco le parti statiche
            drPrimaPrin.Item("CODDITT") = strDittaCorrente
            drPrimaPrin.Item("pn_datreg") = NTSCDate(strDatreg)
            drPrimaPrin.Item("pn_numreg") = lNumeroReg
            drPrimaPrin.Item("pn_riga") = 1
            drPrimaPrin.Item("pn_rigaiva") = 0
            drPrimaPrin.Item("pn_conto") = lContoCF
            ' The account lookup runs only for a nonzero account. Reading Rows(0) requires
            ' ValCodiceDb to have filled dttTconto, and an empty result lands in the Catch block.
            If lContoCF <> 0 Then
                oCldPrin.ValCodiceDb(lContoCF.ToString, strDittaCorrente, "ANAGRA", "N", "", dttTconto, "", "", "")
                drPrimaPrin("xx_tipo") = dttTconto.Rows(0)("an_tipo")
            End If
            drPrimaPrin.Item("pn_contodef") = 0

            ' Default causal and movement type come from the first dttTabcauc row, so an empty
            ' table aborts into the Catch block.
            drPrimaPrin("pn_causale") = dttTabcauc.Rows(0).Item("tb_codcauc")  'Proponiamo la causale di default
            drPrimaPrin("xx_tipmov") = dttTabcauc.Rows(0).Item("tb_tipmov")    'Imposto HIDDEN per il tipo del movimento

            drPrimaPrin.Item("pn_partite") = strPartiteCF

            ' Any sign other than "D" takes the Avere branch. pn_importo and pn_impval are signed,
            ' positive on Dare and negated on Avere, while the side columns hold the unsigned
            ' total. Example: dTotDoc 100 with sign "A" gives pn_importo -100, pn_avere 100,
            ' pn_dare 0.
            If strSegnoContoCf = "D" Then
                'Caso di logica del conto unico
                'Conto cf in Dare
                drPrimaPrin("pn_darave") = "D"
                drPrimaPrin("pn_importo") = dTotDoc
                drPrimaPrin("pn_dare") = dTotDoc
                drPrimaPrin("pn_dareval") = dTotdocval
                drPrimaPrin("pn_impval") = dTotdocval
                drPrimaPrin("pn_avere") = 0
                drPrimaPrin("pn_avereval") = 0
                drPrimaPrin("pn_imponib") = 0
                drPrimaPrin("pn_imponibval") = 0
            Else
                'Conto cf in Avere
                drPrimaPrin("pn_darave") = "A"
                drPrimaPrin("pn_importo") = dTotDoc * -1
                drPrimaPrin("pn_avere") = dTotDoc
                drPrimaPrin("pn_avereval") = dTotdocval
                drPrimaPrin("pn_impval") = dTotdocval * -1
                drPrimaPrin("pn_dare") = 0
                drPrimaPrin("pn_dareval") = 0
                drPrimaPrin("pn_imponib") = 0
                drPrimaPrin("pn_imponibval") = 0
            End If


            ' Blank or whitespace-only dates are stored as DBNull instead of being converted.
            If strDatdoc.Trim = "" Then
                drPrimaPrin.Item("pn_datdoc") = System.DBNull.Value
            Else
                drPrimaPrin.Item("pn_datdoc") = NTSCDate(strDatdoc)  'Data documento
            End If
            drPrimaPrin.Item("pn_alfdoc") = strAlfDoc
            drPrimaPrin.Item("pn_numdoc") = lNumdoc

            drPrimaPrin.Item("pn_annpar") = nAnnpar
            ' Only an exactly empty string is replaced by a single space; other values are stored
            ' unchanged.
            drPrimaPrin.Item("pn_alfpar") = IIf(strAlfpar = "", " ", strAlfpar)
            drPrimaPrin.Item("pn_numpar") = lNumpar

            drPrimaPrin.Item("pn_descr") = ComponiDescaucCF()
            drPrimaPrin.Item("pn_scadenz") = strScadenCF
            drPrimaPrin.Item("pn_escomp") = nEscompCorr
            drPrimaPrin.Item("pn_controp") = 0
            ' A counterpart account is copied only when the flag is on and a later row has a
            ' nonzero amount and account and pn_csriga >= 0. The repeated Select sorts by pn_riga,
            ' so index 0 is the lowest such row, and its account and xx_conto are used.
            If bRegIvaContropRiga1 And dsShared.Tables("PRINOT").Select("pn_importo <> 0 AND pn_conto <> 0 AND pn_riga > 1 AND pn_csriga >= 0").Length > 0 Then
                drPrimaPrin.Item("pn_controp") = NTSCInt(dsShared.Tables("PRINOT").Select("pn_importo <> 0 AND pn_conto <> 0 AND pn_riga > 1 AND pn_csriga >= 0", "pn_riga")(0).Item("pn_conto"))
                drPrimaPrin.Item("xx_descontrop") = NTSCStr(dsShared.Tables("PRINOT").Select("pn_importo <> 0 AND pn_conto <> 0 AND pn_riga > 1 AND pn_csriga >= 0", "pn_riga")(0).Item("xx_conto"))
            End If
            drPrimaPrin.Item("pn_fllg") = " "
            drPrimaPrin.Item("pn_flri") = " "
            drPrimaPrin.Item("pn_flst") = " "
            drPrimaPrin.Item("pn_tregiva") = " "
            drPrimaPrin.Item("pn_nregiva") = 0
            drPrimaPrin.Item("pn_codiva") = 0
            drPrimaPrin.Item("pn_aliqiva") = 0
            drPrimaPrin.Item("pn_contocf") = 0
            drPrimaPrin.Item("pn_indetr") = 0
            drPrimaPrin.Item("pn_numpro") = nNumpro1
            drPrimaPrin.Item("pn_tipacq") = " "
            drPrimaPrin.Item("pn_codccos") = 0
            drPrimaPrin.Item("pn_ultdesc") = " "
            drPrimaPrin.Item("pn_codvalu") = nValuta
            drPrimaPrin.Item("pn_cambio") = dCambio
            drPrimaPrin.Item("pn_integr") = strPnint
            ' Value date, start date and end date all take the registration date.
            drPrimaPrin.Item("pn_dtvaluta") = NTSCDate(strDatreg)

            drPrimaPrin.Item("pn_datini") = NTSCDate(strDatreg)
            drPrimaPrin.Item("pn_datfin") = NTSCDate(strDatreg)

            drPrimaPrin.Item("pn_spunta") = "N"
            drPrimaPrin.Item("pn_chiusecb") = "N"
            ' Round-tripping through the short date string keeps today's date without the time of
            ' day.
            drPrimaPrin.Item("pn_ultagg") = NTSCDate(Date.Now.ToShortDateString)
            drPrimaPrin.Item("pn_opnome") = oApp.User.Nome
            drPrimaPrin.Item("pn_dtcomiva") = NTSCDate(strDtcomiva)
            drPrimaPrin.Item("pn_dtcomplaf") = NTSCDate(strDtcomplaf)


            ' New documents take cs_riga from the CAUCSET row nCsrigaCF, while reopened ones keep
            ' nCsrigaOpen. The flags after this block always come from row nCsrigaCF.
            If bNew Then  'Controllo sulla Riapertura di Documento
                drPrimaPrin.Item("pn_csriga") = dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_riga")
            Else
                drPrimaPrin.Item("pn_csriga") = nCsrigaOpen
            End If

            drPrimaPrin.Item("pn_movincp") = dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_movincp")
            drPrimaPrin.Item("pn_movcron") = dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_movcron")


            ' The CAUCSET description wins unless it is blank, in which case the causal table's
            ' description is used.
            If NTSCStr(dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_descauc")) = "" Then
                drPrimaPrin.Item("pn_descauc") = dttTabcauc.Rows(0).Item("tb_descauc")
            Else
                drPrimaPrin.Item("pn_descauc") = dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_descauc")
            End If

            drPrimaPrin.Item("pn_codstsa") = 0
            drPrimaPrin.Item("pn_alfpro") = strAlfpro1
            drPrimaPrin.Item("pn_tipmovr") = dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_tipmovr")
            drPrimaPrin.Item("pn_tipmovc") = 0
            drPrimaPrin.Item("pn_flcee") = "M"
            drPrimaPrin.Item("pn_flrsm1") = "O"
            drPrimaPrin.Item("pn_flrsm2") = "N"
            drPrimaPrin.Item("pn_rivend") = "N"
            drPrimaPrin.Item("pn_mista") = "N"
            drPrimaPrin.Item("pn_codforf") = 0
            drPrimaPrin.Item("pn_codagr") = 0
            drPrimaPrin.Item("pn_topagr") = 0

            ' With nIvaDiff = 1 the row refers to itself: this registration's date and number, row
            ' 1. Otherwise it copies the stored references, with an empty date becoming DBNull.
            If nIvaDiff = 1 Then 'Prime note della gestione iva differita
                drPrimaPrin.Item("pn_ieddatregr") = NTSCDate(strDatreg)
                drPrimaPrin.Item("pn_iednumregr") = lNumeroReg
                drPrimaPrin.Item("pn_iedrigaregr") = 1

            Else
                ' Ramo alimentato da fondo cassa che deve recuperare

                drPrimaPrin.Item("pn_ieddatregr") = IIf(strIvadifDatregr = "", System.DBNull.Value, strIvadifDatregr)
                drPrimaPrin.Item("pn_iednumregr") = lIvadifNumregr 'RIf alla prima riga della registrazione fondo cassa
                drPrimaPrin.Item("pn_iedrigaregr") = lIvadifRigaregr


            End If
            ' Overwrites the 0 written to pn_codccos earlier with nCodCcos.
            drPrimaPrin.Item("pn_codccos") = nCodCcos


            ' Document references are copied from the first row the unsorted pn_riga > 0 filter
            ' returns, and only when that row's pn_tmtipreg is "F".
            If dsShared.Tables("PRINOT").Select("pn_riga > 0").Length > 0 Then
                'Esiste almeno una riga del castelleto-ivato

                'DEVO RIPORTARE I DATI SOLO PER FATTURE
                If NTSCStr(dsShared.Tables("PRINOT").Select("pn_riga > 0")(0).Item("pn_tmtipreg")) = "F" Then
                    drPrimaPrin("pn_tmtipork") = dsShared.Tables("PRINOT").Select("pn_riga > 0")(0).Item("pn_tmtipork")
                    drPrimaPrin("pn_tmanno") = dsShared.Tables("PRINOT").Select("pn_riga > 0")(0).Item("pn_tmanno")
                    drPrimaPrin("pn_tmserie") = dsShared.Tables("PRINOT").Select("pn_riga > 0")(0).Item("pn_tmserie")
                    drPrimaPrin("pn_tmnumdoc") = dsShared.Tables("PRINOT").Select("pn_riga > 0")(0).Item("pn_tmnumdoc")
                    drPrimaPrin("pn_tmtipreg") = dsShared.Tables("PRINOT").Select("pn_riga > 0")(0).Item("pn_tmtipreg")
                End If


            End If

            drPrimaPrin.Item("pn_dianno") = nAnnDic
            drPrimaPrin.Item("pn_dinumero") = lNumDic

            ' Only the local reference is released; the row stays in dttTprin.
            drPrimaPrin = Nothing

            ' AcceptChanges marks the new row Unchanged, so later code that checks for Added rows
            ' will not see it as pending.
            dttTprin.AcceptChanges()

            ' Se arrivo qui va tutto bene
            Return True

        Catch ex As Exception

            ' GestErrorCallThrow decides between rethrowing and raising a remote event. In the
            ' event case the function continues to Return False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If


        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns the first dttTabcauc description unless bRegistrazIva is set. In that case
    ''' cs_autdescau of CAUCSET row nCsrigaCF selects the pattern, and the result is capped at 255
    ''' characters, trimmed and never empty.
    ''' </summary>
    Public Overridable Function ComponiDescaucCF() As String
        '*************************************************************
        'PROCEDURA:     ComponiDescaucCF
        'DESCRIZIONE:   Componi la descausale per la prima riga sul cf
        'PARAMETRI: Nessuno
        'RITORNO:   Stringa causale composta
        '*************************************************************
        Dim strCausale, strCausaleok As String

        strCausaleok = ""
        strCausale = ""

        Try

            strCausaleok = NTSCStr(dttTabcauc.Rows(0).Item("tb_descauc"))
            If bRegistrazIva Then
                ' Prepares the account text for case 2: it is cut to 255 characters, then to the
                ' part before the first " - ". Example: "1001 - Customer " becomes "1001".
                strCausale = strContoCF.Trim & " "
                If strCausale.Length > 255 Then strCausale = strCausale.Substring(0, 255)
                If strCausale.IndexOf(" - ") > -1 Then strCausale = strCausale.Substring(0, strCausale.IndexOf(" - ")).Trim

                Select Case NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_autdescau"))
                    Case 0
                        strCausaleok = strDescr.Trim & " "

                    ' Joins document date, number and "/"+alphanumeric suffix with single spaces,
                    ' leaving the number or suffix empty when they are zero or blank. Example:
                    ' number 0 and a blank suffix leave strDatdoc followed by two spaces, which
                    ' the Trim below removes.
                    Case 1
                        strCausaleok = strDatdoc & " " & IIf(lNumdoc <> 0, lNumdoc.ToString, "").ToString & " " & IIf(strAlfDoc.Trim = "", "", "/" + strAlfDoc).ToString

                    Case 2

                        ' Same as case 1 with the trimmed account code appended.
                        strCausaleok = strDatdoc & " " & IIf(lNumdoc <> 0, lNumdoc.ToString, "").ToString & " " & IIf(strAlfDoc.Trim = "", "", "/" + strAlfDoc).ToString & " " & strCausale


                    Case 3

                        ' Same truncation as strCausale but stored as the result, giving the bare
                        ' account code.
                        strCausaleok = strContoCF.Trim & " " 'Solo il conto senza riferimento ne alla partita ne al protocollo
                        If strCausaleok.Length > 255 Then strCausaleok = strCausaleok.Substring(0, 255)
                        If strCausaleok.IndexOf(" - ") > -1 Then strCausaleok = strCausaleok.Substring(0, strCausaleok.IndexOf(" - ")).Trim


                    ' Unknown codes behave like case 0.
                    Case Else
                        strCausaleok = strDescr.Trim & " "

                End Select
                If strCausaleok.Length > 255 Then strCausaleok = strCausaleok.Substring(0, 255)
                strCausaleok = strCausaleok.Trim
                ' A single space replaces an empty result, so this branch never returns "".
                If strCausaleok = "" Then strCausaleok = " "


            End If

            Return strCausaleok

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            ' After a reported, non-thrown error this returns whatever was built so far, which may
            ' be "".
            Return strCausaleok

        End Try

    End Function


#End Region

End Class
