' Provides lookups and checks used while entering an accounting registration: the day's exchange
' rate, an account's current balance, the protocol number, the document and protocol series, the
' VAT competence date and the suspended cost/revenue account. Simple lookups forward to the
' data-access object oCldPrin together with the current company code. The checks read and change
' the instance's registration fields (series, document number, VAT register numbers) and report
' each change back to the caller through ThrowRemoteEvent, with a key prefix such as "NUMDOCNEW:",
' "ALFDOCNEW:", "REGIVA1_N:" or "ALFPROT_1:" followed by the new value. Every method ends with the
' same catch: GestErrorCallThrow decides whether the error is rethrown as NTSException or sent to
' the caller as a message event, in which case the function returns a default or fallback value.
Imports SytaVan.CLN__STD

Partial Public Class CLECGPRIN
    Inherits CLE__BASN

    ''' <summary>
    ''' Returns the rate that oCldPrin finds for the currency code and the validity date string.
    ''' When an error is reported as an event instead of rethrown, the function falls off the end
    ''' and returns 0.
    ''' </summary>
    Public Overridable Function CercaCambioDiOggi(ByVal nCodVal As Integer, ByVal dtDataValidita As String) As Decimal
        Try
            Return Me.oCldPrin.CercaCambioDiOggi(nCodVal, dtDataValidita)
        Catch ex As Exception
            ' When GestErrorCallThrow is true the error is wrapped and rethrown, so the next line
            ' does not run; otherwise the caller receives it as an event with an empty key.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError, , False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError, , False)))
        End Try
    End Function

    'Questa funzione serve a calcolare il saldo attuale di un conto prendendo in considerazione sia il progressivo che
    'le partite aperte (non contabilizzate)
    Public Overridable Function CalcolaSaldoAttuale(ByVal lConto As Integer) As Decimal
        Try
            ' Takes tb_escomp and tb_escompp from the first row of dttDitta as integers, and
            ' passes True only when tb_azdoppes is exactly "S". dttDitta must hold at least one
            ' row; an empty table makes Rows(0) fail and the catch takes over.
            Return Me.oCldPrin.CalcolaSaldoAttuale(strDittaCorrente, lConto, NTSCInt(Me.dttDitta.Rows(0).Item("tb_escomp")), _
                                                   NTSCInt(Me.dttDitta.Rows(0).Item("tb_escompp")), _
                                                   IIf(Me.dttDitta.Rows(0).Item("tb_azdoppes").ToString = "S", True, False))
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError, , False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError, , False)))
        End Try
    End Function

    ''' <summary>
    ''' Reads the "P" numbering counter whose key is strTiporeg, then strSerie, then the last three
    ''' digits of nNumreg zero-padded, for the year of strDatreg. For example "A", "B" and 5 give
    ''' "AB005", and 12 gives "012"; 1234 keeps only "234". It returns 0 when the chosen register is
    ''' unset or strObbnpro is not "S".
    ''' </summary>
    Public Overridable Function RitornaNumPro(ByVal strTiporeg As String, ByVal strSerie As String, ByVal nNumreg As Integer, _
                                              ByVal nReg As Integer) As Integer
        Dim nNumPro As Integer = 0
        Try
            ' nReg 1 checks register 1; any other value checks register 2. Return Nothing on an
            ' Integer function yields 0.
            If nReg = 1 Then
                If nRegiva1 = 0 Then
                    Return Nothing
                End If
            Else
                If nRegiva2 = 0 Then
                    Return Nothing
                End If
            End If

            'rkits 13871
            If strObbnpro <> "S" Then Return Nothing
            'end  rkits 13871

            nNumPro = oCldPrin.LegNuma(strDittaCorrente, "P", strTiporeg + strSerie + Microsoft.VisualBasic.Right("000" & nNumreg, 3), NTSCDate(strDatreg).Year, True)
            ' On a handled error the function falls through and returns 0 instead of this value.
            Return nNumPro
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError, , False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError, , False)))
        End Try
    End Function

    ''' <summary>
    ''' Checks the document series against the numbering table and proposes the document number,
    ''' series and VAT register that come from it. It returns True at once for records that are not
    ''' new or not VAT registrations, and False only when the lookup itself fails or a handled error
    ''' occurs.
    ''' </summary>
    Public Overridable Function ControllaSeriedoc(ByVal nSorgente As Integer) As Boolean
        Dim dttTest As New Data.DataTable
        Dim strAlfa As String = ""
        Dim nNumprog As Integer = 0
        Dim nRegiva As Integer = 0
        Dim nMaxProg As Integer = 0
        Try
            If bNew = False Then
                Return True
            End If
            If Not bRegistrazIva Then
                Return True
            End If
            ' Both IIf branches are evaluated; the document date is used unless it is empty, in
            ' which case the registration date is used.
            If Not oCldPrin.ControllaSeriedoc(strDittaCorrente, (IIf(Me.strDatdoc = "", Me.strDatreg, Me.strDatdoc).ToString), dttTest) Then
                Return False
            End If
            Dim i As Integer
            For i = 0 To dttTest.Rows.Count - 1
                Dim dRow As DataRow
                dRow = dttTest.Rows(i)
                ' Remembers the series, progressive + 1 and register of the first row, as the
                ' fallback used when no row matches the document series.
                If strAlfa = "" Then
                    strAlfa = dRow.Item("tb_numserie").ToString
                    nNumprog = NTSCInt(dRow.Item("tb_numprog")) + 1
                    nRegiva = NTSCInt(dRow.Item("tb_numval"))
                End If
                ' On the first row whose series equals strAlfDoc, nMaxProg is still 0, so the new
                ' number (tb_numprog + 1) is sent unless tb_numprog is -1, and bConfnumdoc is
                ' raised.
                If dRow.Item("tb_numserie").ToString = Me.strAlfDoc Then
                    If nMaxProg <> (NTSCInt(dRow.Item("tb_numprog")) + 1) Then
                        nMaxProg = NTSCInt(dRow.Item("tb_numprog")) + 1
                        Me.ThrowRemoteEvent(New NTSEventArgs("NUMDOCNEW:" & nMaxProg.ToString, ""))
                        bConfnumdoc = True
                    End If
                    nRegiva = NTSCInt(dRow.Item("tb_numval"))
                    dttTest.Clear()
                    ' Jumps over the not-found block so that a matching series keeps strAlfDoc and
                    ' goes straight to the register check.
                    GoTo ControlloRegistro
                End If
                dRow = Nothing
            Next
            dttTest.Clear()
            ' No row matched: after the warning, the document takes the first row's series and
            ' number. With an empty table the series becomes " ", the proposed number is 0 and
            ' nRegiva stays 0. The year in the message comes from strDatreg even when the lookup
            ' used strDatdoc.
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759031011476000, "La serie del documento non è presente nella tabella delle numerazioni nell'anno |" & NTSCDate(Me.strDatreg).Year.ToString & "| per le fatture emesse!")))
            If strAlfa = "" Then
                strAlfa = " "
            End If
            strAlfDoc = strAlfa
            nMaxProg = nNumprog
            Me.ThrowRemoteEvent(New NTSEventArgs("NUMDOCNEW:" & nMaxProg.ToString, ""))
            ThrowRemoteEvent(New NTSEventArgs("ALFDOCNEW:" & strAlfDoc, ""))
ControlloRegistro:
            ' nSorgente 0 silently aligns the active register with the one from the numbering
            ' table: register 1 when strTregiva2 is blank, otherwise register 2. Values 1 and 2
            ' only warn without changing anything, and other values do nothing.
            If nSorgente = 0 Then
                If Me.strTregiva2.Trim = "" Then
                    If nRegiva1 <> nRegiva Then
                        nRegiva1 = nRegiva
                        Me.ThrowRemoteEvent(New NTSEventArgs("REGIVA1_N:" & nRegiva1, ""))
                    End If
                Else
                    If nRegiva2 <> nRegiva Then
                        nRegiva2 = nRegiva
                        Me.ThrowRemoteEvent(New NTSEventArgs("REGIVA2_N:" & nRegiva2, ""))
                    End If
                End If
            ElseIf nSorgente = 1 Then
                ' The register 1 warning is given only when no second register type is set.
                If Me.strTregiva2.Trim = "" And nRegiva1 <> nRegiva Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759031030040000, "Attenzione: il registro IVA 1 impostato è diverso da quello associato alla serie del documento indicato nella tabella delle numerazioni nell'anno |" & NTSCDate(Me.strDatreg).Year.ToString & "| per le fatture emesse!")))
                End If
            ElseIf nSorgente = 2 Then
                If nRegiva2 <> nRegiva Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759031046420000, "Attenzione: il registro IVA 2 impostato è diverso da quello associato alla serie del documento indicato nella tabella delle numerazioni nell'anno |" & NTSCDate(Me.strDatreg).Year.ToString & "| per le fatture emesse!")))
                End If
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError, , False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError, , False)))
            ' Nothing on a Boolean function gives False, so a handled error fails the check.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Validates protocol series 1 when nRegiva is 1, and series 2 for any other value, for new VAT
    ''' registrations only. A "|" series is replaced by " " with a warning, and "§" skips the
    ''' remaining checks. The function returns True unless a handled error makes it fall through to
    ''' False.
    ''' </summary>
    Public Overridable Function ControllaSerieProt(ByVal nRegiva As Integer) As Boolean
        Try
            If Not bNew Then
                Return True
            End If
            If Not bRegistrazIva Then
                Return True
            End If
            If nRegiva = 1 Then
                If strAlfpro1 = "|" Then
                    strAlfpro1 = " "
                    Me.ThrowRemoteEvent(New NTSEventArgs("ALFPROT_1:" & strAlfpro1, ""))
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129301366117031250, "Attenzione: Non è possibile utilizzare la serie protocollo") & " '|'"))
                End If
                If strAlfpro1 <> "§" Then
                    ' The test mode decides the check. Mode 0 warns if the series is unused in the
                    ' year. Mode 1 forces strSerieProt1. Modes 2 and 3 accept any of two or three
                    ' configured series, and otherwise pick one by strTipoDocIva, falling back to
                    ' the first.
                    Select Case Me.nTipoTestProt
                        Case 0
                            ' The usage check is skipped for registrations dated in January.
                            If NTSCDate(strDatreg).Month <> 1 Then
                                If Not oCldPrin.SerieProtocolloUsataNellAnno(strDittaCorrente, strAlfpro1, Me.strDatreg) Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759031129482000, "Attenzione: la serie protocollo selezionata non è mai stata utilizzata nell'anno di registrazione!")))
                                End If
                            End If
                        Case 1
                            If strAlfpro1 <> strSerieProt1 Then
                                strAlfpro1 = strSerieProt1
                                Me.ThrowRemoteEvent(New NTSEventArgs("ALFPROT_1:" & strAlfpro1, ""))
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127982266931406250, "La serie indicata è diversa da quella ammessa!")))
                            End If
                        Case 2
                            If strAlfpro1 <> strSerieProt1 And strAlfpro1 <> strSerieProt2 Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759031305832000, "La serie indicata è diversa da una di quelle ammesse!")))
                                ' strTipoDocIva "2" selects the second allowed series; "1" and any
                                ' other value select the first.
                                If strTipoDocIva = "1" Then
                                    strAlfpro1 = strSerieProt1
                                ElseIf strTipoDocIva = "2" Then
                                    strAlfpro1 = strSerieProt2
                                Else
                                    strAlfpro1 = strSerieProt1
                                End If
                                Me.ThrowRemoteEvent(New NTSEventArgs("ALFPROT_1:" & strAlfpro1, ""))
                            End If
                        Case 3
                            If strAlfpro1 <> strSerieProt1 And strAlfpro1 <> strSerieProt2 _
                                                And strAlfpro1 <> strSerieProt3 Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127982267360000000, "La serie indicata è diversa da una di quelle ammesse!")))
                                ' Same choice as mode 2, extended to strTipoDocIva "3" for the
                                ' third allowed series.
                                If strTipoDocIva = "1" Then
                                    strAlfpro1 = strSerieProt1
                                ElseIf strTipoDocIva = "2" Then
                                    strAlfpro1 = strSerieProt2
                                ElseIf strTipoDocIva = "3" Then
                                    strAlfpro1 = strSerieProt3
                                Else
                                    strAlfpro1 = strSerieProt1
                                End If
                                Me.ThrowRemoteEvent(New NTSEventArgs("ALFPROT_1:" & strAlfpro1, ""))
                            End If
                    End Select
                End If
            Else
                If strAlfpro2 = "|" Then
                    strAlfpro2 = " "
                    Me.ThrowRemoteEvent(New NTSEventArgs("ALFPROT_2:" & strAlfpro2, ""))
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129301366948916016, "Attenzione: Non è possibile utilizzare la serie protocollo") & " '|'"))
                End If
                If strAlfpro2 <> "§" Then
                    Select Case Me.nTipoTestProt2
                        ' Mirrors the register 1 logic, using nTipoTestProt2 and strSerieProt21 to
                        ' strSerieProt23.
                        Case 0
                            If NTSCDate(strDatreg).Month <> 1 Then
                                If Not oCldPrin.SerieProtocolloUsataNellAnno(strDittaCorrente, strAlfpro2, Me.strDatreg) Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759031152726000, "Attenzione: la serie protocollo selezionata non è mai stata utilizzata nell'anno di registrazione!")))
                                End If
                            End If
                        Case 1
                            If strAlfpro2 <> strSerieProt21 Then
                                strAlfpro2 = strSerieProt21
                                ' Sends strSerieProt21, which equals the value just assigned to
                                ' strAlfpro2.
                                Me.ThrowRemoteEvent(New NTSEventArgs("ALFPROT_2:" & strSerieProt21, ""))
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759031221124000, "La serie indicata è diversa da quella ammessa!")))
                            End If
                        Case 2
                            If strAlfpro2 <> strSerieProt21 And strAlfpro2 <> strSerieProt22 Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759031277596000, "La serie indicata è diversa da una di quelle ammesse!")))
                                If strTipoDocIva = "1" Then
                                    strAlfpro2 = strSerieProt21
                                ElseIf strTipoDocIva = "2" Then
                                    strAlfpro2 = strSerieProt22
                                Else
                                    strAlfpro2 = strSerieProt21
                                End If
                                Me.ThrowRemoteEvent(New NTSEventArgs("ALFPROT_2:" & strAlfpro2, ""))
                            End If
                        Case 3
                            If strAlfpro2 <> strSerieProt21 And strAlfpro2 <> strSerieProt22 _
                                                And strAlfpro2 <> strSerieProt23 Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759031291480000, "La serie indicata è diversa da una di quelle ammesse!")))
                                If strTipoDocIva = "1" Then
                                    strAlfpro2 = strSerieProt21
                                ElseIf strTipoDocIva = "2" Then
                                    strAlfpro2 = strSerieProt22
                                ElseIf strTipoDocIva = "3" Then
                                    strAlfpro2 = strSerieProt23
                                Else
                                    strAlfpro2 = strSerieProt21
                                End If
                                Me.ThrowRemoteEvent(New NTSEventArgs("ALFPROT_2:" & strAlfpro2, ""))
                            End If
                    End Select
                End If
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError, , False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError, , False)))
        End Try
    End Function

    ''' <summary>
    ''' Forwards the lookup to oCldPrin; the registration date and number come back through the
    ''' ByRef parameters. A handled error returns False and leaves them as oCldPrin left them.
    ''' </summary>
    Public Overridable Function TrovaNumregFromNumprot(ByVal strTregiva As String, ByVal nRegiva As Integer, ByVal nAnnoIva As Integer, _
                                            ByVal strAlfprot As String, ByVal lnumprot As Integer, ByRef strDatregOut As String, _
                                            ByRef lNumregOut As Integer) As Boolean
        Try
            Return oCldPrin.TrovaNumregFromNumprot(strDittaCorrente, strTregiva, nRegiva, nAnnoIva, strAlfprot, lnumprot, strDatregOut, lNumregOut)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError, , False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError, , False)))
        End Try
    End Function

    ''' <summary>
    ''' Works out the VAT competence date as a string. Only when bAutotrasp is set and the causal's
    ''' tb_gestdtciva is "R" does it move past the registration date. Because Or does not
    ''' short-circuit, dttTabcauc needs a row even when bAutotrasp is false.
    ''' </summary>
    Public Overridable Function CalcolaDtcomiva() As String
        Dim nMonth As Integer = 0
        Try


            If Not Me.bAutotrasp Or NTSCStr(Me.dttTabcauc.Rows(0).Item("tb_gestdtciva")) <> "R" Then

                Return Me.strDatreg
            End If

            ' "M" passes the date one month after registration to FineMese. "T" maps the
            ' registration month to a fixed quarter date: months 1-3 give 30/06, 4-6 give 30/09
            ' and 7-9 give 31/12 of the same year, while months 10-12 give 31/03 of the next year.
            ' For example, month 11 of a year Y gives 31/03 of Y+1. "A" keeps the registration
            ' date.
            Select Case Me.strTipoLiqui
                Case "M"
                    Return FineMese(NTSCDate(Me.strDatreg).AddMonths(1).ToShortDateString)
                Case "T"
                    nMonth = NTSCDate(Me.strDatreg).Month
                    If nMonth <= 3 Then
                        Return IntSetDate("30/06/" & NTSCDate(Me.strDatreg).Year.ToString)
                    ElseIf nMonth > 3 And nMonth <= 6 Then
                        Return IntSetDate("30/09/" & NTSCDate(Me.strDatreg).Year.ToString)
                    ElseIf nMonth > 6 And nMonth <= 9 Then
                        Return IntSetDate("31/12/" & NTSCDate(Me.strDatreg).Year.ToString)
                    ElseIf nMonth > 9 Then
                        Return IntSetDate("31/03/" & (NTSCDate(Me.strDatreg).Year + 1).ToString)
                    End If
                Case "A"
                    Return Me.strDatreg
            End Select
            ' Any other liquidation type, including an empty one, returns an empty string.
            Return ""
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError, , False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError, , False)))
            ' After a handled error the registration date is returned, so the caller still gets a
            ' usable date.
            Return Me.strDatreg
        End Try
    End Function

    ''' <summary>
    ''' For professionals only, maps an account to the suspended account of its kind: type "K" gives
    ''' lContoCostSosp and "R" gives lContoRicSosp. Any other type, a non-professional or a handled
    ''' error gives 0.
    ''' </summary>
    Public Overridable Function RitornaContoRicaviSospesi(ByVal lConto As Integer) As Integer
        Dim strTipoConto As String = ""

        Try


            If Not Me.bProfessionista Then
                Return Nothing
            End If

            'Estrapolo il tipo conto
            strTipoConto = oCldPrin.RitornaTipoConto(lConto, strDittaCorrente)

            Select Case strTipoConto
                Case "K"
                    Return lContoCostSosp
                Case "R"
                    Return lContoRicSosp
                Case Else
                    ' The warning names the account and its translated type, and the function then
                    ' returns 0 so the caller can tell no suspended account applies.
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127994350053335000, "Non sarà possibile girare il conto |" & lConto & "| di tipo '|" & TraduciTipoConto(strTipoConto) & "'| a costi/ricavi sospesi in quanto per tipologia non è ne un costo ne un ricavo!")))
                    Return Nothing
            End Select
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError, , False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError, , False)))
        End Try
    End Function

End Class
