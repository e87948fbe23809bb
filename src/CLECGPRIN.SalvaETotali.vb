' Saves a registration and keeps the VAT and column totals that the class holds in shared fields.
' Salva checks the input with DoubleIva, or with TestPreCancella on delete, and builds the first
' PRINOT row in a copy of the table. It then hands dsShared and many class fields to
' oCldPrin.Salva and turns the returned szErr code into remote events that carry new protocol or
' document numbers. While that save runs, bNonValidare is set, and this stops CalcolaTotGriIVA
' from recomputing the MOVIVA totals. AggiornaTotalizzatori rebuilds the arTot and arTotval
' columns from the PRINOT rows and from the CAUCSET row selected by nCsrigaCF.
Imports SytaVan.CLN__STD

Partial Public Class CLECGPRIN
    Inherits CLE__BASN
    '***	 TESTATA	***
    ' - SI DICHIARANO DEL PARI LIVELLO

    '***	 TESTATA	***

    Public Overridable Function Apri_Pers(ByVal strDataReg As String, ByRef lNumreg As Int32, ByVal bTestaPnInt As Boolean, ByVal lModuliAbilitatiDitta As Int32, ByVal lModuliExAbilitatiDitta As Int32, ByVal strEscomp As String, ByRef dsPrin As DataSet, ByRef bCausale99 As Boolean, ByRef nEscomp As Integer, ByVal lModuliSupAbilitatiDitta As Int32) As Boolean

        ' Only returns True; none of its arguments is read, and the ByRef ones come back
        ' unchanged.
        Try
            Apri_Pers = True
        Catch ex As Exception
            ' GestErrorCallThrow chooses the error path: either rethrow as NTSException or raise a
            ' remote event with the GestError text. On the event path the function returns the
            ' Boolean default, False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Public Overridable Function Ripristina() As Boolean

        Try
            ' Clears the pending-changes flag that Salva also clears after a successful save.
            bPrinHasChanges = False
            Ripristina = True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    'Protocollo 1
    'punto per 3° registro
    'Protocollo 2

    Public Overridable Function Salva(ByVal strState As String) As Boolean

        ' bRet holds the data-layer result, and szErr receives the status code that the block
        ' after the save acts on.
        Dim bRet As Boolean = False
        Dim dttPrinot As New DataTable
        Dim dttTabduri As New DataTable
        Dim szErr As String = ""
        Dim nLegnuma As Integer = 0

        Try
            Dim bNoControp As Boolean

            ' Any state other than "D" must pass DoubleIva, and "D" must pass TestPreCancella. A
            ' failure returns False before the data layer is called.
            If strState <> "D" Then
                If Not DoubleIva() Then
                    Salva = False
                    Exit Function
                End If

                ' sul caricamento di una variazione non riempie i conti di contropartita 
                If Not bNoRiempiControp And Not bRegistrazIva Then
                    ' Contropartita accounts are filled only when neither bNoRiempiControp nor
                    ' bRegistrazIva is set.
                    TestSetControp()
                End If
            Else
                If Not TestPreCancella() Then
                    Salva = False
                    Exit Function
                End If
            End If

            'serve per prendere un nuovo protocollo dell'ultima tabella quando cambio mese di registrazione
            If strState = "N" And bRegistrazIva Then
                ' For a new ("N") VAT registration this loads the rows for register 1 in the year
                ' of strDatreg. A failure aborts the save. The rows are cleared right away, so
                ' only the call's success and side effects count here.
                If Not oCldPrin.GetTabduriTabatti(strDittaCorrente, strTregiva1, nRegiva1, CLN__STD.NTSCDate(strDatreg).Year, dttTabduri) Then Salva = False : Exit Function
                dttTabduri.Clear()
            End If

            ' serve per accorpare i CONTROPARTITA in un unico movimento
            ' Function per compilare le registrazioni
            dttPrinot = dsShared.Tables("PRINOT").Clone()

            ' Clone copies only the schema, so dttPrinot starts empty. It gets its first row only
            ' when not deleting; on "D" it is passed to the data layer empty.
            If strState <> "D" Then
                If Not CompilaPrimaRigaPrinot(dttPrinot) Then Salva = False : Exit Function
            End If

            ' The flag is passed to the data layer and is True when CastellettoIvaCambiato returns
            ' False.
            bNoControp = Not CastellettoIvaCambiato()

            ' This flag makes CalcolaTotGriIVA return at once while the data layer works on
            ' dsShared. It is reset after the call and in the Catch, so a failed save cannot leave
            ' the totals frozen.
            bNonValidare = True
            ' The description comes from the first row of dttTabcauc. An empty table raises an
            ' exception here, and the Catch below handles it.
            bRet = oCldPrin.Salva(strDittaCorrente, dsShared, strState, strDatreg, lNumeroReg _
                                        , nIvaDiff, bRegistrazIva, strPnint, lContoCF, nAnnpar, strAlfpar _
                                        , lNumpar, lModuliAbilitatiDitt, dttPrinot, bProfessionista _
                                        , bRitenute, bCespiti, strMargine, bNoGiroContiSospesi _
                                        , bGiroAutom, lCurContiva2, strSegnoContiva2, strTregiva2 _
                                        , nRegiva2, nNumpro2, strAlfpro2, strObbnpro, bForzaProt1 _
                                        , bForzaProt2, dTiporelProtNum, dTiporelProtNum2, strTregiva1 _
                                        , nRegiva1, strAlfpro1, nNumpro1, strObbndoc, bConfnumdoc _
                                        , strAlfDoc, lNumdoc, dttTabcauc.Rows(0).Item("tb_descauc").ToString _
                                        , nCodCcos, szErr, bCa2, bGestPrincomp, lContoClientiCRB, bNoControp _
                                        , bModDII)
            bNonValidare = False
            ' Only a successful save clears the change flag. A non-empty szErr does not undo it.
            If bRet Then bPrinHasChanges = False
            ' "NUMPRO1_N:" and "NUMPRO2_N:" show a message, set that protocol number to 0 and send
            ' it as "NUMPRO1_N:0" or "NUMPRO2_N:0". "NUMDOCNEW:" recomputes the document number.
            ' Any other text is shown as an error message.
            If szErr <> "" Then
                If szErr = "NUMPRO1_N:" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128048570400771375, "Non è stato possibile aggiornare il numero del protocollo per il primo registro IVA (Oppure il numero di protocollo risulta essere già stato utilizzato). " & vbNewLine & _
                                    "Verificate che nella tabella delle numerazioni per ditta/protocollo acquisti/vendite la serie indicata per il primo protocollo sia stata attivata per l'anno in fase di registrazione!")))
                    nNumpro1 = 0
                    ThrowRemoteEvent(New NTSEventArgs("NUMPRO1_N:" & nNumpro1.ToString, ""))
                ElseIf szErr = "NUMPRO2_N:" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759030939872000, "Non è stato possibile aggiornare il numero del protocollo per il secondo registro IVA (Oppure il numero di protocollo risulta essere già stato utilizzato). " & vbNewLine & _
                                    "Verificate che nella tabella delle numerazioni per ditta/protocollo acquisti/vendite la serie indicata per il secondo protocollo sia stata attivata per l'anno in fase di registrazione!")))
                    nNumpro2 = 0
                    ThrowRemoteEvent(New NTSEventArgs("NUMPRO2_N:" & nNumpro2.ToString, ""))
                ElseIf szErr = "NUMDOCNEW:" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128048570696396375, "Attenzione: cambiato numero documento")))
                    ' Gets a number from LegNuma with "A", the series strAlfDoc and the
                    ' registration year; the blocks below compare it with lNumdoc.
                    nLegnuma = oCldPrin.LegNuma(strDittaCorrente, "A", strAlfDoc, CLN__STD.NTSCDate(strDatreg).Year, True)
                    'Modifica per incremento nuovo numero DOCUMENTO DOPO INSERIMENTO PRIMO PROTOCOLLO
                    If strTregiva1 = "S" Or strTregiva1 = "V" Then
                        If lNumdoc <> nLegnuma Then
                            lNumdoc = nLegnuma
                            ThrowRemoteEvent(New NTSEventArgs("NUMDOCNEW:" & nLegnuma.ToString, ""))
                        End If
                        'Aggiornamento primo protocollo con valore nuovo documento 
                        If dTiporelProtNum = 1 And lNumdoc <> nNumpro1 Then
                            nNumpro1 = CLN__STD.NTSCInt(lNumdoc)
                            ThrowRemoteEvent(New NTSEventArgs("NUMPRO1_N:" & nNumpro1.ToString, ""))
                        End If
                    End If
                    ' The second register repeats the check. If the first block already set
                    ' lNumdoc to nLegnuma, no second NUMDOCNEW event fires, but protocol 2 can
                    ' still be aligned.
                    If strTregiva2 = "S" Or strTregiva2 = "V" Then
                        If lNumdoc <> nLegnuma Then
                            lNumdoc = nLegnuma
                            ThrowRemoteEvent(New NTSEventArgs("NUMDOCNEW:" & nLegnuma.ToString, ""))
                        End If
                        'Aggiornamento secondo protocollo con valore nuovo documento 
                        If dTiporelProtNum2 = 1 And lNumdoc <> nNumpro2 Then
                            nNumpro2 = CLN__STD.NTSCInt(lNumdoc)
                            ThrowRemoteEvent(New NTSEventArgs("NUMPRO2_N:" & nNumpro2.ToString, ""))
                        End If
                    End If
                Else
                    ThrowRemoteEvent(New NTSEventArgs("", szErr))
                End If

            End If

            ' Salva_Pers runs only after a save with no status code, and its result is ignored.
            If bRet And szErr = "" Then Salva_Pers(strState)
            ' The result is bRet alone, so a save that reported "NUMDOCNEW:" can still return
            ' True.
            Salva = bRet

        Catch ex As Exception
            ' Resets the flag so a later CalcolaTotGriIVA works again after an exception.
            bNonValidare = False

            'Gestione Errori
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Only returns True; Salva calls it after a clean save.
    ''' </summary>
    Public Overridable Function Salva_Pers(ByVal strState As String) As Boolean
        Try
            Salva_Pers = True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    Public Sub CalcolaTotGriIVA(ByVal ds As DataSet)
        Dim i As Integer = 0
        Dim rd As DataRow
        Try
            ' The method returns before the reset, so during a save the totals keep their previous
            ' values.
            If bNonValidare Then Exit Sub

            ' All twelve totals are zeroed first, so an empty MOVIVA leaves every total at 0.
            dTotImponib = 0
            dImpDetr = 0
            dImpNoDetr = 0

            dTotIva = 0
            dIvaDetr = 0
            dIvaNoDetr = 0

            dTotImponibVal = 0
            dImpDetrVal = 0
            dImpNoDetrVal = 0
            dTotIvaVal = 0
            dIvaDetrVal = 0
            dIvaNoDetrVal = 0
            If ds.Tables("MOVIVA").Rows.Count = 0 Then Exit Sub

            For i = 0 To ds.Tables("MOVIVA").Rows.Count - 1
                rd = ds.Tables("MOVIVA").Rows(i)

                ' Deleted rows are skipped; reading field values of a deleted DataRow would throw.
                If ds.Tables("MOVIVA").Rows(i).RowState <> DataRowState.Deleted Then
                    ' Each running sum is rounded with ArrDbl after every addition. Base amounts
                    ' use TrovaNdec(0) decimals, and the currency amounts (Val) use the decimals
                    ' of nValuta.
                    dTotImponib = ArrDbl(dTotImponib + CLN__STD.NTSCDec(rd("mi_imponib")), oCldPrin.TrovaNdec(0))
                    dTotImponibVal = ArrDbl(dTotImponibVal + CLN__STD.NTSCDec(rd("mi_imponibval")), oCldPrin.TrovaNdec(nValuta))

                    dTotIva = ArrDbl(dTotIva + CLN__STD.NTSCDec(rd("mi_importo")), oCldPrin.TrovaNdec(0))
                    dTotIvaVal = ArrDbl(dTotIvaVal + CLN__STD.NTSCDec(rd("mi_IMPVAL")), oCldPrin.TrovaNdec(nValuta))

                    ' Only "D" rows add non-deductible VAT, worked out as mi_importo * mi_INDETR /
                    ' 100. For example, 220 at 40 gives 88. A negative amount is handled on its
                    ' absolute value and then negated, so -220 gives -88 and ArrDblEcc always
                    ' rounds a positive value.
                    If CLN__STD.NTSCStr(rd("mi_darave")) = "D" Then
                        If CLN__STD.NTSCDec(rd("mi_importo")) < 0 Then
                            dIvaNoDetr = ArrDbl(dIvaNoDetr + (ArrDblEcc((Math.Abs(CLN__STD.NTSCDec(rd("mi_importo"))) * CLN__STD.NTSCDec(rd("mi_INDETR"))) / 100, oCldPrin.TrovaNdec(0)) * (-1)), oCldPrin.TrovaNdec(0))
                            dIvaNoDetrVal = ArrDbl(dIvaNoDetrVal + (ArrDblEcc((Math.Abs(CLN__STD.NTSCDec(rd("mi_IMPVAL"))) * CLN__STD.NTSCDec(rd("mi_INDETR"))) / 100, oCldPrin.TrovaNdec(nValuta)) * (-1)), oCldPrin.TrovaNdec(nValuta))
                        Else
                            dIvaNoDetr = ArrDbl(dIvaNoDetr + ArrDblEcc((CLN__STD.NTSCDec(rd("mi_importo")) * CLN__STD.NTSCDec(rd("mi_INDETR"))) / 100, oCldPrin.TrovaNdec(0)), oCldPrin.TrovaNdec(0))
                            dIvaNoDetrVal = ArrDbl(dIvaNoDetrVal + ArrDblEcc((CLN__STD.NTSCDec(rd("mi_IMPVAL")) * CLN__STD.NTSCDec(rd("mi_INDETR"))) / 100, oCldPrin.TrovaNdec(nValuta)), oCldPrin.TrovaNdec(nValuta))
                        End If

                    End If
                End If
            Next i

            ' Deductible VAT is the rest: dTotIva 220 with 88 non-deductible gives 132.
            dIvaDetr = ArrDbl(dTotIva - dIvaNoDetr, oCldPrin.TrovaNdec(0))
            dIvaDetrVal = ArrDbl(dTotIvaVal - dIvaNoDetrVal, oCldPrin.TrovaNdec(nValuta))

            ' dImpNoDetr is not changed by the loop and stays 0 here, so dImpDetr equals
            ' dTotImponib.
            dImpDetr = ArrDbl(dTotImponib - dImpNoDetr, oCldPrin.TrovaNdec(0))
            dImpDetrVal = ArrDbl(dTotImponibVal - dImpNoDetrVal, oCldPrin.TrovaNdec(nValuta))

            ' When strSegnoContoCf is "A", all twelve totals change sign; dTotIva 220 becomes
            ' -220.
            If strSegnoContoCf = "A" Then
                dTotImponib = dTotImponib * (-1)
                dTotImponibVal = dTotImponibVal * (-1)
                dTotIva = dTotIva * (-1)
                dTotIvaVal = dTotIvaVal * (-1)
                dIvaNoDetr = dIvaNoDetr * (-1)
                dIvaNoDetrVal = dIvaNoDetrVal * (-1)
                dIvaDetr = dIvaDetr * (-1)
                dIvaDetrVal = dIvaDetrVal * (-1)
                dImpNoDetr = dImpNoDetr * (-1)
                dImpNoDetrVal = dImpNoDetrVal * (-1)
                dImpDetr = dImpDetr * (-1)
                dImpDetrVal = dImpDetrVal * (-1)
            End If


        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub
    Public Overridable Sub AggiornaTotalizzatori()
        Dim nSegnoDare As Integer = 0
        Dim nColonna As Integer = 0


        Try

            ' Only columns 11 to 30 are reset. Entries below 11 keep whatever they held.
            For nColonna = 11 To 30
                arTot(nColonna) = 0
                arTotval(nColonna) = 0
            Next

            ' SCORRO I MOVIMENTI DI CONTROPARTITA PER POPOLARE I TOTALIZZATORI ALFA
            Dim drCont As DataRow
            ' DataTable.Select returns current rows by default, so deleted PRINOT rows are left
            ' out. The filter also drops rows whose pn_riga is 0 or less.
            Dim rsC As DataRow() = dsShared.Tables("PRINOT").Select("pn_riga > 0")
            For Each drCont In rsC
                With drCont
                    ' SE IL CONTO E' GIUSTO ED IL MOVIMENTO HA IVA LANCIO LA PROCEDURA
                    If CLN__STD.NTSCInt(.Item("pn_conto")) <> 0 _
                            And CLN__STD.NTSCDec(.Item("xx_importoda")) + CLN__STD.NTSCDec(.Item("xx_impvalda")) <> 0 Then
                        ' ESTRAGGO IL SEGNO DARE
                        nSegnoDare = NTSCInt(IIf(.Item("pn_darave").ToString = "D", 1, -1))
                        ' ELABORO SULLA COLONNA MANCANTE I VALORI DELLA COLONNA CALCOLATA
                        ' L'OPERAZIONE VIENE EFFETTUATA SEMPRE PER TUTTE LE COLONNE PDC
                        If CLN__STD.NTSCInt(.Item("xx_incrtot1")) <> 0 Then
                            ' A row counts only with a non-zero pn_conto and a non-zero sum of
                            ' xx_importoda and xx_impvalda. Its amounts go to column xx_incrtot1,
                            ' signed +1 for "D" and -1 otherwise. For example, 100 with "A" and
                            ' column 12 gives arTot(12) -= 100.
                            nColonna = NTSCInt(.Item("xx_incrtot1"))
                            arTot(nColonna) += NTSCDec(.Item("xx_importoda")) * nSegnoDare
                            arTotval(nColonna) += NTSCDec(.Item("xx_impvalda")) * nSegnoDare
                        End If
                        ' ELABORO SULLA COLONNA MANCANTE I VALORI DELLA COLONNA CALCOLATA
                        ' L'OPERAZIONE VIENE EFFETTUATA SOLO PER LE COLONNE SUPERIORI
                        If CLN__STD.NTSCInt(.Item("xx_incrtot2")) <> 0 And CLN__STD.NTSCInt(.Item("xx_incrtot2")) <> CLN__STD.NTSCInt(.Item("xx_incrtot1")) Then
                            ' The second column is used only when it is non-zero and differs from
                            ' the first, so a row never adds to the same column twice.
                            nColonna = CLN__STD.NTSCInt(.Item("xx_incrtot2"))
                            arTot(nColonna) += CLN__STD.NTSCDec(.Item("xx_importoda")) * nSegnoDare
                            arTotval(nColonna) += CLN__STD.NTSCDec(.Item("xx_impvalda")) * nSegnoDare
                        End If
                    End If

                End With
            Next

            If bRegistrazIva Then
                ' For VAT registrations, the CAUCSET row at nCsrigaCF adds dTotDoc and dTotdocval
                ' with +1 when strSegnoContoCf is "D". The two column checks are independent, so
                ' if cs_incrtot1 equals cs_incrtot2 the document total is added twice.
                nSegnoDare = NTSCInt(IIf(strSegnoContoCf = "D", 1, -1))
                If CLN__STD.NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)("cs_incrtot1")) > 0 Then
                    arTot(CLN__STD.NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)("cs_incrtot1"))) += dTotDoc * nSegnoDare
                    arTotval(CLN__STD.NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)("cs_incrtot1"))) += dTotdocval * nSegnoDare
                End If
                If CLN__STD.NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)("cs_incrtot2")) > 0 Then
                    arTot(CLN__STD.NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)("cs_incrtot2"))) += dTotDoc * nSegnoDare
                    arTotval(CLN__STD.NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)("cs_incrtot2"))) += dTotdocval * nSegnoDare
                End If
            End If

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub
    Public Overridable Function TrovaNdec(ByVal nCodValuta As Integer) As Integer
        Try
            ' Delegates to oCldPrin. On the remote-event error path it returns 0, the Integer
            ' default.
            TrovaNdec = oCldPrin.TrovaNdec(nCodValuta)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", (GestError(ex, Me, "", oApp.InfoError, "", False))))
            End If
        End Try

    End Function
    Public Overridable Sub Scorporo(ByVal dIvaInclusa As Decimal, ByVal nCodiceIva As Integer, ByRef dImponibile As Decimal, ByRef dImposta As Decimal, Optional ByVal nDec As Integer = -1)

        Try
            ' Passes nDec through unchanged, -1 when omitted. The results come back through the
            ' ByRef dImponibile and dImposta.
            oCldPrin.Scorporo(dIvaInclusa, nCodiceIva, dImponibile, dImposta, nDec)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try


    End Sub

    Public Overridable Function ConvImpValuta(ByVal dImpval As Decimal, ByVal nCodVal As Integer, ByVal dtDataValidita As DateTime, ByVal dCambiout As Decimal, Optional ByRef bCancel As Boolean = False) As Decimal

        Try
            ' Always passes strDittaCorrente and False. bCancel is passed on ByRef, and on the
            ' remote-event error path the result is 0.
            ConvImpValuta = oCldPrin.ConvImpValuta(strDittaCorrente, False, dImpval, nCodVal, dtDataValidita, dCambiout, bCancel)

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function

End Class
