Partial Public Class CLECGPRIN
    Inherits CLE__BASN

    '-------------------------------------------------------------------------------------------------------------------
    '''<summary>
    ''' Seleziona tutte le scadenze da contabilizzare sulla base del file emesso da Bancoposta (Tracciato paxx - xx = versione)
    ''' </summary>
    '''<param name="strFile">Stringa che contiene il percorso dove effettuare l'import del file</param>
    '''<revisionHistory>
    '''<revision date="08/09/2010">
    ''' Possibilità di aggiungere alla partita anche un prefisso contenente l'anno della partita 
    ''' (stesso del documento) -> Risolve la particolarità dei clienti dove il numero della partita è lo stesso a prescindere dell'anno
    '''</revision>
    '''</revisionHistory>
    Overridable Function SelezScadFase1_PT(ByVal strFile As String, ByRef ds As DataSet, ByRef strErr As String) As Boolean

        Dim Sr As IO.StreamReader = Nothing, strRiga As String, sNumPartita As Integer = 0, intNumRiga As Integer = 1
        Dim strLog As String = "", strDataScad As String = "", DecValor As Decimal = CDec(0), IntAnnoPartita As Integer = 0
        Dim strCriteri As String = ""
        Dim ds1 As New DataSet
        Dim numprinc As Integer = 0

        Try

            ' When Bancoposta handling is off, this returns success and ds is left unchanged.
            If bGestBancoposta = False Then
                Return True
            End If

            'Se non è stato indicato un numero di conto nel registro di Business esce
            If strNumCCBancoPosta.Trim = "" Then
                strErr = oApp.Tr(Me, 128097022934464105, "Non è stato indicato un numero di Conto Corrente nel registro di Business. Elaborazione interrotta")
                Return False
            End If

            'La serie delle partite deve essere obbligatoriamente di 1 carattere
            If strSeriePartitaBancoposta.Length <> 1 Then
                strErr = oApp.Tr(Me, 128097023678347465, "La serie delle partite indicata nel registro di Business deve possedere obbligatoriamente 1 carattere. Elaborazione interrotta")
                Return False
            End If

            If Not IsNumeric(strNumCCBancoPosta) Then
                strErr = oApp.Tr(Me, 128097024166437705, "Il numero di Conto Corrente indicato nel registro di Business non è numerico. Elaborazione interrotta")
                Return False
            End If

            ' The length is checked on the trimmed value. The row comparison below uses the
            ' untrimmed value.
            If strNumCCBancoPosta.Trim.Length <> 12 Then
                strErr = oApp.Tr(Me, 128097024625236265, "Il numero di Conto Corrente indicato nel registro di Business non è lungo 12 caratteri. Elaborazione interrotta")
                Return False
            End If

            'Creazione File di Log
            If LogStart("BNCGPRIN.log", oApp.Tr(Me, 130365882637089696, "Import scadenze da Bancoposta")) = False Then
                strErr = oApp.Tr(Me, 128097043028044189, "Si è verificato un errore in fase di creazione file di log. Elaborazione interrotta")
                Return False
            End If

            ' Year prefixing of the receivable number is off by default. It is read once, before
            ' the file is processed.
            Dim gBancoPostaAddAnnoNumdoc As Integer = NTSCInt(oCldPrin.GetSettingBus("Bscgprin", "Opzioni", ".", "BancopostaAddAnnoNumdoc", "0", " ", "0"))
            Dim gBancoPostaAddAnnoNumdocDaAnno As Integer = NTSCInt(oCldPrin.GetSettingBus("Bscgprin", "Opzioni", ".", "BancopostaAddAnnoNumdocDaAnno", "2099", " ", "2099"))
            Dim gBancoPostaAddAnnoNumdocAAnno As Integer = NTSCInt(oCldPrin.GetSettingBus("Bscgprin", "Opzioni", ".", "BancopostaAddAnnoNumdocAAnno", "2099", " ", "2099"))

            'Apro il file in lettura
            Sr = New IO.StreamReader(strFile)
            Do While Not Sr.EndOfStream
                strRiga = Sr.ReadLine
                ' Rows with causal 999 are skipped without a log entry, but the row counter still
                ' advances so later log lines keep the file numbering.
                If Mid(strRiga, 34, 3) = "999" Then GoTo NextRecord

                ' Characters 28-33 are read from the end backwards to build the text "DD/MM/YY".
                ' The "00" padding keeps two digits per part even when the line is too short.
                strDataScad = Right("00" & Mid(strRiga, 32, 2), 2) & "/" & Right("00" & Mid(strRiga, 30, 2), 2) & "/" & Right("00" & Mid(strRiga, 28, 2), 2)
                strDataScad = IntSetDate(strDataScad)

                ' The amount has 8 integer digits at 37 and 2 decimal digits at 45. For example,
                ' "00001234" and "56" give "00001234,56", which is 1234.56.
                DecValor = NTSCDec(IntSetNum(Mid(strRiga, 37, 8) & "," & Mid(strRiga, 45, 2)))
                DecValor = ArrDbl(DecValor, oCldPrin.TrovaNdec(0))

                sNumPartita = NTSCInt(Mid(strRiga, 62, 6))
                IntAnnoPartita = NTSCInt(Mid(strRiga, 68, 4))

                If gBancoPostaAddAnnoNumdoc <> 0 Then
                    ' The year prefix applies only when the receivable year is within the
                    ' configured range, which defaults to 2099 through 2099. For example, year
                    ' 2010 and number 123 become 201000123. The largest result, 2099 × 100000 +
                    ' 999999, still fits in an Integer.
                    If IntAnnoPartita <= gBancoPostaAddAnnoNumdocAAnno And IntAnnoPartita >= gBancoPostaAddAnnoNumdocDaAnno Then
                        sNumPartita = IntAnnoPartita * 100000 + sNumPartita
                    End If
                End If

                strLog = oApp.Tr(Me, 130365883269741897, "La riga n° |" & intNumRiga.ToString & "| del file Bancoposta" & vbNewLine & _
                    "    data di pagamento bollettino: |" & strDataScad & "|" & vbNewLine & _
                    "    importo.....................: |" & Format(DecValor, "#,##0.00") & "|" & vbNewLine & _
                    "    causale.....................: |" & Mid(strRiga, 34, 3) & "|" & vbNewLine & _
                    "    numero C/C..................: |" & NTSCDec(Mid(strRiga, 16, 12)) & "|" & vbNewLine & _
                    "    numero partita..............: |" & sNumPartita.ToString & "|" & vbNewLine & _
                    "    serie partita...............: |" & strSeriePartitaBancoposta & "|" & vbNewLine & _
                    "    anno partita................: |" & IntAnnoPartita.ToString & "|" & vbNewLine & _
                    "    codice Cliente..............: |" & Mid(strRiga, 72, 6) & "|")

                If Mid(strRiga, 34, 3) <> "896" Then strLog &= vbNewLine & oApp.Tr(Me, 130365884463171759, "    non possiede il numero causale (896) valida." & vbNewLine & _
                        "    La riga è stata scartata.") & vbNewLine : LogWrite(strLog, True) : GoTo NextRecord


                ' This is an exact string comparison with the 12 characters at position 16.
                ' Leading zeros and spaces in the registry value must match the file.
                If Mid(strRiga, 16, 12) <> strNumCCBancoPosta Then strLog &= vbNewLine & oApp.Tr(Me, 130365884643951852, "    possiede un numero di Conto Corrente diverso da quello indicato nel registro di Business." & vbNewLine & _
                        "    La riga è stata scartata.") & vbNewLine : LogWrite(strLog, True) : GoTo NextRecord

                'Seleziono il cliente in base al codice cliente recuperato nel file
                '(campo 'Nostro c/o loro' dell'anagrafica clienti/fornitori)
                numprinc = oCldPrin.GetCliFornPVR(strDittaCorrente, "C", Mid(strRiga, 72, 6), "")
                ' The customer is looked up by the 6-character code at position 72. Zero means no
                ' customer has that code.
                If numprinc = 0 Then
                    strLog &= vbNewLine & oApp.Tr(Me, 130365884872856637, "    possiede un Codice Cliente '|" & Mid(strRiga, 72, 6) & "|' non associato ad alcun numero Cliente indicato in Anagrafica Clienti/Fornitori (campo 'Nostro c/o loro')." & vbNewLine & _
                        "    La riga è stata scartata.") & vbNewLine : LogWrite(strLog, True) : GoTo NextRecord
                End If

                ' Criteria are separated by "§". They select only open, unsettled debit rows with
                ' no deferred collection code, so a receivable that is already settled can never
                ' be matched twice.
                strCriteri = "sc_conto = " & numprinc.ToString & _
                            "§sc_annpar = " & IntAnnoPartita & _
                            "§sc_alfpar = '" & strSeriePartitaBancoposta & "'" & _
                            "§sc_numpar = " & sNumPartita & _
                            "§sc_integr = 'N'§sc_flsaldato = 'N'§sc_codincdiff = 0" & _
                            "§sc_darave = 'D'"

                ' ds1 is emptied before each load so that Table 0 only holds the rows for the
                ' current line.
                ds1.Tables.Clear()

                ' If loading fails, the file and the log are closed and processing stops, so rows
                ' already matched are left in ds.
                If oCldPrin.Apri_Carica_Scaden(ds1, strDittaCorrente, "", 0, True, 0, strPnint, strCriteri) = False Then
                    Sr.Close()
                    LogStop()
                    Return False
                End If

                'Se non esiste lo scadenzario
                If ds1.Tables(0).Rows.Count = 0 Then
                    strLog &= vbNewLine & oApp.Tr(Me, 130365885125980017, "    NON possiede dati relativi nello Scadenzario." & vbNewLine & _
                        "    La riga è stata scartata.") & vbNewLine : LogWrite(strLog, True) : GoTo NextRecord
                End If

                ' The match must be exact. DecValor has already been rounded to the decimals from
                ' TrovaNdec(0), so the stored sc_importo has to equal that rounded value. Only the
                ' first row returned is compared and imported.
                If Not (NTSCDec(ds1.Tables(0).Rows(0).Item("sc_importo"))) = DecValor Then
                    strLog &= vbNewLine & oApp.Tr(Me, 130365885301135146, "    possiede un importo diverso da quello indicato nello scadenzario." & vbNewLine & _
                        "    La riga è stata scartata.") & vbNewLine : LogWrite(strLog, True) : GoTo NextRecord
                End If

                'Se è la prima riga vado a formattare il dataset al giusto tracciato
                If ds.Tables.Count = 0 Then
                    ' The output layout is cloned from the first matched query. If the caller
                    ' passes a DataSet that already has tables, rows are appended to its Table 0.
                    ds.Tables.Add(ds1.Tables(0).Clone)
                End If

                'Importo i dati nel DataSet con i dati Scadenzario ricavato
                ds.Tables(0).ImportRow(ds1.Tables(0).Rows(0))

                'Inserisco nelle ultime righe dello scadenzario le info relative al pagamento della fattura (che verrà popolato come descritto
                'in testata con i dati relativi alle contabilizzazioni effettuate
                ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1).Item("sc_flsaldato") = "S"
                ' strDatreg and lNumeroReg must be set before the call. The rows are only marked
                ' in the DataSet; nothing is saved here.
                ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1).Item("sc_dtsaldato") = NTSCDate(strDatreg)
                ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1).Item("sc_rgsaldato") = lNumeroReg

                'Svuoto il dataset per la prossima lettura
                ds1.Tables(0).Clear()
                ds1.Tables.Clear()

NextRecord:
                intNumRiga += 1
            Loop

            'Chiudo il file aperto precedentemente
            Sr.Close()

            LogStop()

            Return True

        Catch ex As Exception
            LogStop()
            ' If the error is not rethrown, it is raised as an event and the function returns
            ' False.
            If Not Sr Is Nothing Then Sr.Close()

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If

            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Function

    '-------------------------------------------------------------------------------------------------------------------
    Overridable Function SelezScadFase1_MAV(ByVal strFile As String, ByRef ds As DataSet, ByRef strErr As String) As Boolean
        Dim Sr As IO.StreamReader = Nothing, strRiga As String, sNumPartita As String = ""
        Dim DecValor As Decimal = CDec(0), flConto As Integer = 0, IntAnnoPartita As Integer = 0
        Dim strCriteri As String = ""
        Dim ds1 As New DataSet

        Try

            Sr = New IO.StreamReader(strFile)
            strRiga = Sr.ReadLine

            ' The first line must start with the " IM" header. The file is then reopened so the
            ' main loop reads it from the start. The header is ignored there because it is not a "
            ' 14" record.
            If Left(strRiga, 3) <> " IM" Then
                Sr.Close()
                strErr = oApp.Tr(Me, 128097059832301885, "Il file non rispetta il tracciato M.AV. standard!")
                Return False
            End If
            Sr.Close()

            'Apro il file in lettura
            Sr = New IO.StreamReader(strFile)

            Do While Not Sr.EndOfStream
                strRiga = Sr.ReadLine
                ' Only " 14" records with code 07000 or 07011 carry a payment amount.
                If Left(strRiga, 3) = " 14" And (Mid(strRiga, 29, 5) = "07000" Or Mid(strRiga, 29, 5) = "07011") Then
                    ' The amount is in cents. For example, "0000000012345" is 123.45.
                    DecValor = NTSCDec(Mid(strRiga, 34, 13)) / 100
                    If flConto = 0 Then
                        flConto = NTSCInt(Mid(strRiga, 70, 5))
                        IntAnnoPartita = NTSCInt(Mid(strRiga, 75, 5))
                        sNumPartita = Mid(strRiga, 80, 12)
                    End If
                    'Leggo il record con il tipo record = "59" che contiene le modalità di pagamento
                    Do
                        strRiga = Sr.ReadLine
                    Loop Until strRiga Is Nothing OrElse Left(strRiga, 3) = " 59"
                    ' If the account field is not numeric, a warning is raised and only this
                    ' record is skipped.
                    If Not IsNumeric(Mid(strRiga, 66, 9)) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128097062257684821, "La scadenza n° |" & Mid(strRiga, 4, 7) & "| non contiene gli estremi per la contabilizzazione in automatico " & vbNewLine & "(conto cliente, estremi della partita) Il record verrà scartato.")))
                    Else

                        ' Unlike the Bancoposta import, the installment number and the amount are
                        ' part of the filter. A different amount therefore shows up as "no
                        ' receivable" and not as a mismatch.
                        strCriteri = "sc_conto = " & NTSCInt(Mid(strRiga, 66, 9)).ToString & _
                                    "§sc_annpar = " & NTSCInt(Mid(strRiga, 75, 4)).ToString & _
                                    "§sc_alfpar = '" & Mid(strRiga, 79, 1).Replace("'", "''") & "'" & _
                                    "§sc_numpar = " & NTSCInt(Mid(strRiga, 80, 6)).ToString & _
                                    "§sc_numrata = " & NTSCInt(Mid(strRiga, 86, 2)).ToString & _
                                    "§sc_importoda = " & CDblSQL(DecValor.ToString) & _
                                    "§sc_integr = 'N'§sc_flsaldato = 'N'§sc_codincdiff = 0" & _
                                    "§sc_darave = 'D'"

                        ds1.Tables.Clear()

                        ' If loading fails, the reader is closed and this returns False.
                        If oCldPrin.Apri_Carica_Scaden(ds1, strDittaCorrente, "", 0, True, 0, strPnint, strCriteri) = False Then Sr.Close() : Return False

                        'Se non esiste lo scadenzario
                        If ds1.Tables(0).Rows.Count = 0 Then
                            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128097064873923074, "Nessuna scadenza attiva non saldata con le seguenti caratteristiche: " & vbNewLine & "Conto = |" & Mid(strRiga, 66, 9) & "| - Anno = |" & Mid(strRiga, 75, 4) & "| Serie = '|" & Mid(strRiga, 79, 1) & "|' - Numero partita = |" & Mid(strRiga, 80, 6) & "| - Numero rata = |" & Mid(strRiga, 86, 2) & "| - Importo = |" & DecValor.ToString & "|. Il record verrà scartato.")))
                        Else

                            'Se è la prima riga vado a formattare il dataset al giusto tracciato
                            If ds.Tables.Count = 0 Then
                                ds.Tables.Add(ds1.Tables(0).Clone)
                            End If

                            'Importo i dati nel DataSet con i dati Scadenzario ricavato
                            ds.Tables(0).ImportRow(ds1.Tables(0).Rows(0))

                            'Inserisco nelle ultime righe dello scadenzario le info relative al pagamento della fattura (che verrà popolato come descritto
                            'in testata con i dati relativi alle contabilizzazioni effettuate
                            ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1).Item("sc_flsaldato") = "S"
                            ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1).Item("sc_dtsaldato") = NTSCDate(strDatreg)
                            ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1).Item("sc_rgsaldato") = lNumeroReg

                            'Svuoto il dataset per la prossima lettura
                            ds1.Tables(0).Clear()
                            ds1.Tables.Clear()

                        End If  'Se esiste lo scadenzario

                    End If

                End If  'Se è la riga con il tipo record 14, ovvero l'importo
            Loop

            'Chiudo il file aperto precedentemente
            Sr.Close()
            Return True

        Catch ex As Exception

            If Not Sr Is Nothing Then Sr.Close()

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If

            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Function

End Class
