' Decides whether the current accounting registration may be deleted by running a fixed sequence
' of checks over data already loaded on the instance: the shared dataset tables PRIANA2 and
' SCADEN, the company and causal tables, and the registration date, number and flags. Hard blocks
' raise a message event and return False. Soft warnings raise an event and continue or stop
' depending on the RetValue the handler writes back. The function returns True only when every
' check passes or is confirmed. Exceptions are either rethrown or reported as an event, depending
' on GestErrorCallThrow.
Imports SytaVan.CLN__STD
Imports System.Data.SqlClient
Imports System.Windows.Forms

Partial Public Class CLECGPRIN
    Inherits CLE__BASN

    Public Overridable Function TestPreCancella() As Boolean
        Dim dttTabPecg As New DataTable
        Dim dr() As DataRow = Nothing
        Dim evnt As NTSEventArgs = Nothing
        Try
            ' The analytic check runs only when bCa2 is set and PRIANA2 has rows. The comparison
            ' is >=, so a registration dated on the same day as the company's last analytic update
            ' is also blocked.
            If bCa2 Then
                If Me.dsShared.Tables("PRIANA2").Rows.Count > 0 Then
                    If NTSCDate(dttDitta.Rows(0)("tb_dtulaca")) >= NTSCDate(dsShared.Tables("PRIANA2").Rows(0)("pa2_datreg")) Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129235668317656250, _
                                                           "Registrazione non cancellabile: contiene dei collegamenti alla Contabilità analitica " & _
                                                           "'Duplice contabile' e la data di registrazione non è successiva alla data ultimo aggiornamento " & _
                                                           "contabilità analitica indicata in anagrafica ditta (|" & _
                                                           NTSCDate(dttDitta.Rows(0)("tb_dtulaca")).ToShortDateString & "|)")))
                        Return False
                    End If
                End If
            End If


            ' The filter matches three cases: scadenze settled on or after the registration date,
            ' except those settled by this same registration; unsettled debit scadenze flagged for
            ' a distinta with no distinta number and payment type 1 or 2; and any scadenza with a
            ' deferred collection code.
            If Me.bRegistrazIva Then
                ' controllo scandenze saldate
                If Me.dsShared.Tables("SCADEN").Select("((sc_flsaldato = 'S' AND " & _
                    "sc_dtsaldato >= " & CDataSQL(Me.strDatreg) & " AND " & _
                    "NOT (sc_rgsaldato = sc_numreg AND sc_dtsaldato = sc_datreg)) OR " & _
                    "(sc_flsaldato = 'N' AND sc_fldis = 'S' AND sc_numdist = 0 AND sc_darave = 'D' AND " & _
                    "sc_tippaga >= 1 AND sc_tippaga <= 2) OR sc_codincdiff <> 0)").Length > 0 Then
                    ' Attenzione lo scadenziario contiene scadenze saldate, eseguendo la cancellazione le scadenz
                    ' verranno ripristinate, Cancellare??
                    evnt = New NTSEventArgs("MSG_CANCOK", oApp.Tr(Me, 130415195744413328, _
                    "ATTENZIONE: nella registrazione sono presenti delle scadenze saldate." & ControlChars.NewLine & _
                    "Eseguendo la cancellazione le scadenze verranno riaperte (come se fossero degli Acconti)" & ControlChars.NewLine & _
                    "e se il documento provenisse dal magazzino, fino a quando non verranno cancellate tutte le scadenze saldate" & ControlChars.NewLine & _
                    "non sarà possibile ricontabilizzare il documento." & ControlChars.NewLine & _
                    "Proseguire?"))
                    ThrowRemoteEvent(evnt)
                    ' Only the answer "CANCEL" stops the deletion; any other value lets the checks
                    ' continue.
                    If evnt.RetValue = "CANCEL" Then Return False
                End If
            End If


            ' Reads TABPECG into dttTabPecg. The next line reads row 0 of both this table and
            ' dttTabcauc, so each must hold at least one row.
            Me.oCldPrin.ValCodiceDb("1", Me.strDittaCorrente, "TABPECG", "N", , dttTabPecg)
            ' Only when the registration's causal matches tb_cauemef does it warn about settled
            ' scadenze already placed in a distinta (sc_numdist > 0).
            If NTSCInt(dttTabcauc.Rows(0)("tb_codcauc")) = NTSCInt(dttTabPecg.Rows(0)("tb_cauemef")) Then
                dr = Me.dsShared.Tables("SCADEN").Select("sc_flsaldato = 'S' AND sc_numdist > 0")
                If dr.Length > 0 Then
                    ' Attenzione lo scadenziario contiene scadenze compensate , eseguendo la cancellazione le scadenz
                    ' verranno ripristinate, Cancellare??
                    evnt = New NTSEventArgs("MSG_CANCOK", oApp.Tr(Me, 129307403468271484, _
                    "ATTENZIONE: la registrazione contiene scadenze presenti in distinte presentate in banca." & ControlChars.NewLine & _
                    "Ricordarsi di correggere anche dalla distita contenente gli effetti che si stanno cancellando. Proseguire?"))
                    ThrowRemoteEvent(evnt)
                    If evnt.RetValue = "CANCEL" Then Return False
                End If
            End If

            ' dttTabPecg is reused later as the result buffer for the cash VAT query, so its rows
            ' are cleared here.
            dttTabPecg.Clear()

            ' A hard block with no confirmation: it applies to unsettled scadenze of this
            ' registration (same date and number) that carry a deferred collection code.
            If Me.dsShared.Tables("SCADEN").Select("sc_datreg = " & CDataSQL(Me.strDatreg) & " AND " & _
                "sc_numreg = " & CStr(Me.lNumeroReg) & " AND " & _
                "sc_flsaldato = 'N' " & _
                " AND sc_codincdiff <> 0").Length > 0 Then
                ' Non è possibile cancella registrazioni che hanno creato degli incassi/pagamenti differiti tuttora attivi
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129628004780771484, _
                "ATTENZIONE: non è possibile cancella registrazioni che hanno creato scadenze tuttora NON SALDATE collegate ad 'Incassi/pagamenti differiti'." & ControlChars.NewLine & _
                "Prima cancellare l'incasso differito dall'apposito programma.")))
                Return False
            End If

            ' The cash VAT check applies only to an already saved VAT registration whose causal
            ' has tb_tipmov "C".
            If Me.bRegistrazIva = True And Me.bNew = False And _
                NTSCStr(dttTabcauc.Rows(0)("tb_tipmov")) = "C" Then
                ' -- verifica movimentazione 
                '    IED e pagamenti di cassa....
                dttTabPecg.Clear()
                ' If the query reports failure, the function returns False without raising any
                ' message of its own.
                If Not oCldPrin.GetMovivaIedPag(Me.strDittaCorrente, Me.strDatreg, Me.lNumeroReg, _
                            Me.strPnint, dttTabPecg) Then Return False

                If dttTabPecg.Rows.Count > 0 Then
                    evnt = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 130447080483121554, _
                        "Iva di cassa: Attenzione, la registrazione risulta essere già incassata/pagata" & ControlChars.NewLine & _
                        "(anche solo parzialmente), oppure è trascorso più di un anno dalla sua registrazione." & ControlChars.NewLine & _
                        ControlChars.NewLine & _
                        "Cancellandola occorrerà rilanciare tutte" & ControlChars.NewLine & _
                        "le liquidazioni IVA dalla data del primo incasso/pagamento" & ControlChars.NewLine & _
                        "o dalla prima liquidazione oltre un anno dalla data registrazione. Proseguire?"))
                    ThrowRemoteEvent(evnt)
                    ' This prompt is a yes/no prompt, so only "NO" stops the deletion.
                    If evnt.RetValue = "NO" Then Return False
                End If
            End If
            Return True

        Catch ex As Exception
            ' After either branch, the function ends without a Return and so yields the Boolean
            ' default, False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        Finally
            ' Runs on every exit path, including the early returns, so the buffer never keeps rows
            ' after the call.
            dttTabPecg.Clear()
        End Try
    End Function


End Class
