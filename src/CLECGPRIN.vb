' Holds the state of a general-ledger entry with VAT lines: the public fields are filled by other
' code and then read by these methods. GetCodivaCF reads the customer/supplier record.
' CalcolaIvaIndetr adjusts a non-deductible percentage for pro-rata. CalcolaImponibile works out
' what is left of the document total after the existing MOVIVA rows. SetDefaultValueMOVIVA and
' OnAddNewRowMOVIVA prepare new VAT rows from the header fields, so those fields must be set
' before rows are added, and TestPreSalvaRigaIva checks pending rows before accepting them. Every
' method sends exceptions to GestError, then either throws an NTSException or raises a remote
' event, as GestErrorCallThrow decides.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.InteropServices


Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL
Imports SytaVan.CLE__APP
Imports SytaVan.CLE__INFO
Imports SytaVan.CLE__DIAGN
Imports SytaVan.CLN_STRINGTOOLS
Imports SytaVan.MSD__BASE
Imports SytaVan.CLDUTEN.TipoStringaDB
Imports SytaVan.CLDUTEN.CCkeyApri
Imports SytaVan.CLDUTEN.LockingType
Imports SytaVan.CLDUTEN.Protetta

Partial Public Class CLECGPRIN
    Inherits CLE__BASN

#Region " Dichiarazioni Interne "

    Dim Moduli_P As Integer = 1
    Dim ModuliExt_P As Integer = 1024

    Dim ModuliSup_P As Integer = 0
    Dim ModuliSupExt_P As Integer = 0

    Dim ModuliPtn_P As Integer = 0
    Dim ModuliPtnExt_P As Integer = 0

    Dim lModuliAbilitatiDitt As Integer
    Dim lModuliExAbilitatiDitt As Integer

#End Region

#Region " Dichiarazione Proprieta'"

    ''' <summary>
    ''' Data object used here for record lookups, the number of decimals for rounding (TrovaNdec),
    ''' splitting an amount into taxable and VAT (Scorporo) and currency conversion.
    ''' </summary>
    Public oCldPrin As CLDCGPRIN

    ''' <summary>
    ''' Company data; OnAddNewRowMOVIVA reads tb_azstato from Rows(0), so the table must hold at
    ''' least one row before any VAT row is added.
    ''' </summary>
    Public dttDitta As DataTable

    ''' <summary>
    ''' Must contain a "MOVIVA" table: CalcolaImponibile totals its rows and TestPreSalvaRigaIva
    ''' validates and accepts them.
    ''' </summary>
    Public dsShared As DataSet

    ''' <summary>
    ''' Registration date as a string, converted with NTSCDate into mi_datreg of new VAT rows and
    ''' used as the conversion date in CalcolaImponibile.
    ''' </summary>
    Public strDatreg As String = ""
    Public strDtcomiva As String = ""
    Public strDtcomplaf As String = ""
    Public bPrinHasChanges As Boolean
    ''' <summary>
    ''' Copied into mi_numreg of every VAT row added through OnAddNewRowMOVIVA.
    ''' </summary>
    Public lNumeroReg As Integer = 0
    Public bNonValidare As Boolean = False
    Public bInApri As Boolean = False
    Public bAutoDoubleIvaSTD As Boolean = False
    Public bAutotrasp As Boolean = False
    Public strTipoLiqui As String = "M"
    Public bModCI As Boolean = False                      'Indica che le modifiche alla reg. iva classica devono modificare anche la reg. iva inc./int.
    Public bModDII As Boolean = False
    Public dPercControlloImportoDich As Decimal = 0
    Public bSelDichAutomaticamente As Boolean = False
    Public bUsaDtDocPerCambioSuRegA As Boolean = False
    Public bGestMAV As Boolean = False
    Public bGestBancoposta As Boolean = False
    Public strNumCCBancoPosta As String = ""
    Public strSeriePartitaBancoposta As String = " "
    Public bInInsertScadenze As Boolean = False
    Public bInMovimentaCespiti As Boolean = False

    Public strPassw As String = "PASSWORD_PLACEHOLDER"
    Public strCodpcon As String = ""
    Public bSeqObbl As Boolean = False              '24
    Public bForfettario As Boolean = False          '25
    Public bIvaAgricola As Boolean = False          '26
    Public bSemplif As Boolean = False              '27
    Public bRitenute As Boolean = False             '28
    Public bGestStanziamenti As Boolean = False     '29
    Public bGestPrincomp As Boolean = False         '30
    Public bCespiti As Boolean = False              '31
    Public bGestRatei As Boolean = False            '32
    Public bGestPunto As Boolean = False            '33
    Public strTipoChiusure As String = "S"  '34
    Public strGestPunto As String = ""      '35
    ''' <summary>
    ''' Copied into mi_integr of each new VAT row.
    ''' </summary>
    Public strPnint As String = "N"

    Public bAutoDoubleIva As Boolean = True
    Public bCausaleSpecifica As Boolean = False
    Public bGiroAutom As Boolean = False
    Public nLastarSet As Integer = 0
    Public strDtLiquidef As String

    Public bProfessionista As Boolean = False
    Public lContoRicSosp As Integer = 0
    Public lContoCostSosp As Integer = 0
    Public bNoGiroContiSospesi As Boolean = False
    Public bProfessIsFattura As Boolean = False
    Public lContoClientiCRB As Integer = 0
    Public bRitenutIsFattura As Boolean = False

    ''' <summary>
    ''' Declared with upper bound 40, so the array has 41 elements, indexes 0 to 40.
    ''' </summary>
    Public arTotval(40) As Decimal

    Public dsCemo As New DataSet
    Public strCemoTipmov As String = ""
    Public dtrCemo As DataRow = Nothing
    Public dCemoImportocg As Decimal = 0
    Public lCemoControp As Integer = 0
    Public nCemoCodcamc As Integer = 0
    Public nCemoRiga As Integer = 0
    Public bRegIvaProponiControp As Boolean = True
    Public bCa2 As Boolean = False
    Public lIIttproesebappo As Integer = 0
    Public lIItttasks As Integer = 0
    Public dttAccconf As New DataTable

    Public nCodCaucOpen As Integer = 0
    Public nMaxRiga As Integer = 0
    Public bIvaVisContoeIvaInContr As Boolean = False
    Public bRegIvaContropRiga1 As Boolean = False
    Public dttMovivaApri As New DataTable
    Public lContoIVASplitPayment As Integer = 0
    Public strContoIVASplitPayment As String = ""

#End Region

#Region " import/export PRINCOMP"

    Public strRilevplus As String = ""
    Public strTipoamcont As String = ""

#End Region

#Region " Dimensionamento dell'array "

    ''' <summary>
    ''' Also 41 elements (0 to 40), like arTotval.
    ''' </summary>
    Public arTot(40) As Decimal
    ''' <summary>
    ''' Document total in base currency; CalcolaImponibile uses it when nValuta is 0, and dTotdocval
    ''' (foreign currency) otherwise.
    ''' </summary>
    Public dTotDoc As Decimal
    Public dTotdocval As Decimal

#End Region

#Region " Variabili per l'importazione primanota"

    Public nIvaDiff As Integer
    Public strIvadifDatregr As String
    Public lIvadifNumregr As Integer
    Public lIvadifRigaregr As Integer
    Public gnCrighe As Integer = 0
    Public nCodIvaOk(10) As Integer

#End Region

#Region " Variabili per  import/export Commessa "

    Public bNew As Boolean = False
    Public bOpen As Boolean = False

#End Region

#Region " Variabili per la 'procedure' Registri Iva in  import/export Commessa "

    Public bRegNonModifCanc As Boolean = False

    ''' <summary>
    ''' When True, new VAT rows get mi_prodef "D", otherwise "P".
    ''' </summary>
    Public bRegsubollato As Boolean = False
    Public bBloccaIva As Boolean = False
    Public bRegistrazIva As Boolean = False
    Public dttTabcauc As New DataTable
    Public dttTabesco As New DataTable
    Public nCodatti As Integer = 0
    Public bTestSerieFatt As Boolean = False
    Public nOldtregiva As Integer
    Public nTipoTestProt As Integer                 '-Tipo di testata di protocollo
    Public dTiporelProtNum As Integer               '-Tipo di abbina., con num.prot.A/V
    Public strSerieProt1 As String
    Public strSerieProt2 As String
    Public strSerieProt3 As String
    Public nTipoTestProt2 As Integer                '-Tipo di testata di protocollo (codice attivita')
    Public dTiporelProtNum2 As Integer              '-Tipo di abbina., con num.prot.A/V (codice attivita')
    Public strSerieProt21 As String
    Public strSerieProt22 As String
    Public strSerieProt23 As String

    ''' <summary>
    ''' Register 1 values (type, number, account, sign, protocol) are copied into each new MOVIVA
    ''' row. Register 2 only affects the flag defaults and, through nRegiva2, how CalcolaImponibile
    ''' computes the residue.
    ''' </summary>
    Public strTregiva1 As String = ""
    Public nRegiva1 As Integer = 0
    Public lCurContiva1 As Integer = 0
    Public strSegnoContiva1 As String = ""
    Public strAlfpro1 As String = ""
    Public nNumpro1 As Integer = 0
    Public strTregiva2 As String = ""
    Public lCurContiva2 As Integer = 0
    Public strDesCurContiva2 As String = ""
    Public strSegnoContiva2 As String = ""
    ''' <summary>
    ''' A nonzero value makes CalcolaImponibile subtract only the rows' taxable amounts from the
    ''' base-currency total, and skip the Scorporo split.
    ''' </summary>
    Public nRegiva2 As Integer = 0
    Public strAlfpro2 As String = ""
    Public nNumpro2 As Integer = 0
    Public bForzaProt1 As Boolean = False
    Public bForzaProt2 As Boolean = False

    ''' <summary>
    ''' Row counter for VAT lines; OnAddNewRowMOVIVA increments it before use, so with a starting
    ''' value of 0 the first new row gets mi_riga 1.
    ''' </summary>
    Public gnCrigheiva As Integer = 0

    Public bConfnumdoc As Boolean

    Public strDatdoc As String = ""
    Public strAlfDoc As String = " "
    Public lNumdoc As Integer = 0
    ''' <summary>
    ''' Account looked up in ANAGRACF by GetCodivaCF.
    ''' </summary>
    Public lContoCF As Integer = 0
    Public strContoCF As String = ""
    ''' <summary>
    ''' The value "S" makes GetCodivaCF return 0 without any lookup.
    ''' </summary>
    Public strTipoContoCf As String
    Public strSegnoContoCf As String
    ''' <summary>
    ''' The values "R" and "I" are tested when OnAddNewRowMOVIVA chooses defaults for mi_flcee,
    ''' mi_flrsm1 and mi_flrsm2.
    ''' </summary>
    Public strTipsogContoCf As String
    Public nCsrigaCF As Integer
    Public nCsrigaOpen As Integer = 0
    Public nAnnpar As Integer = 0
    Public strAlfpar As String = " "
    Public lNumpar As Integer = 0
    Public strDescr As String = ""
    Public nCodCcos As Integer = 0
    Public nAnnDic As Integer = 0
    Public lNumDic As Integer = 0
    Public strPartiteCF As String
    Public strScadenCF As String
    Public strObbddoc As String = "N"
    Public strObbndoc As String = "N"
    Public strObbnpro As String = "N"
    Public strGestdtciva As String = "N"
    Public strTipoDocIva As String = "N"
    Public nVerDocIva As Integer = 0
    Public bControllaNumdoc As Boolean = False
    ''' <summary>
    ''' Only "N" lets CalcolaImponibile split the residue with Scorporo; any other value leaves the
    ''' whole residue as taxable.
    ''' </summary>
    Public strMargine As String = ""
    Public nCodusatdef As Integer = 0
    Public strUsatTipmov As String
    Public nUsatRiga As Integer
    Public nUsatCodiva As Integer
    Public strUsatDesciva As String
    Public dUsatImporto As Decimal
    Public strUsatDescr As String

    ''' <summary>
    ''' "P" enables the pro-rata adjustment in CalcolaIvaIndetr, using dPerProrata as a percentage.
    ''' </summary>
    Public strProrata As String = ""
    Public dPerProrata As Decimal = 0
    Public bVentilcorr As Boolean = False
    Public bNoRiempiControp As Boolean = False

    Public bCheckDatregIVA As Boolean = False

    'variabili pianetacaffe 
    Public dTotImponib As Decimal = 0
    Public dImpDetr As Decimal = 0
    Public dImpNoDetr As Decimal = 0
    Public dTotIva As Decimal = 0
    Public dIvaDetr As Decimal = 0
    Public dIvaNoDetr As Decimal = 0
    Public dTotImponibVal As Decimal = 0
    Public dImpDetrVal As Decimal = 0
    Public dImpNoDetrVal As Decimal = 0
    Public dTotIvaVal As Decimal = 0
    Public dIvaDetrVal As Decimal = 0
    Public dIvaNoDetrVal As Decimal = 0
    ''' <summary>
    ''' 0 means base currency. Any other value makes CalcolaImponibile work on foreign-currency
    ''' columns and convert the result with dCambio.
    ''' </summary>
    Public nValuta As Integer = 0
    Public dCambio As Decimal = 0
    Public bGestPVR As Boolean = False
    Public strIdPVR As String = ""
    Public strCausNotAllow As String

#End Region

#Region " Variabili del documento"

    Public nEscompCorr As Integer = 0
    Public bProponiIvaInded As Boolean = False
    Public bCalcolaScadSuABPD As Boolean = False

#End Region

#Region " Variabili ritenute "

    Public dTotRitenuta770 As Decimal = 0
    Public dTotEnasarco As Decimal = 0
    Public dTotContrpercip As Decimal = 0
    Public dTotRitenutaProf As Decimal = 0

#End Region

    Public bAutoCollegaScadenze As Boolean = True
    Public bSaldaESpezzaAutScadenzaUnica As Boolean = False

    Public nCodpagRDDefault As Integer = 0
    Public nCodpagAcconti As Integer = -1

    Public Overridable Function GetCodivaCF() As Integer
        Dim dttAnagra As New DataTable

        Try

            ' Account type "S" has no customer/supplier record to read, so 0 is returned.
            If strTipoContoCf = "S" Then
                Return 0
            End If

            'Cerco l'anagrafica cliente / fornitore
            Call oCldPrin.ValCodiceDb(lContoCF.ToString, strDittaCorrente, "ANAGRACF", "N", "", dttAnagra, "", "", "")

            ' If no record is found the result is 0. If an exception is reported as an event
            ' instead of thrown, the function also ends returning the Integer default 0.
            If dttAnagra.Rows.Count > 0 Then
                Return NTSCInt(dttAnagra.Rows(0).Item("an_codese"))

            End If
            Return 0

        Catch ex As Exception

            If GestErrorCallThrow() Then

                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

            End If

            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Function

    Public Overridable Function CalcolaIvaIndetr(ByVal dIntetr As Decimal) As Decimal

        Try

            ' Only purchase-type register "A" with pro-rata "P" is adjusted; every other case
            ' returns the input percentage unchanged.
            If strTregiva1 <> "A" Then
                Return dIntetr
            End If

            If strProrata <> "P" Then
                Return dIntetr
            End If

            ' The deductible part is reduced by the pro-rata share. For example, dIntetr 40 and
            ' dPerProrata 25 give 40 + 60 * 25 / 100 = 55, rounded to the decimals from
            ' TrovaNdec(0).
            Return ArrDbl(dIntetr + (100 - dIntetr) * dPerProrata / 100, oCldPrin.TrovaNdec(0))

        Catch ex As Exception

            If GestErrorCallThrow() Then

                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

            End If

            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Function

    Public Overridable Sub CalcolaImponibile(ByVal nCodiva As Integer, ByRef dIva As Decimal, ByRef dImponibOut As Decimal, ByRef dImponibValOut As Decimal)
        Dim dImponib As Decimal = 0
        Dim dResiduo As Decimal
        Dim dTotImpRighe As Decimal = 0
        Dim dTotIvaRighe As Decimal = 0
        Dim i As Integer = 0

        Try

            ' Outputs are cleared first, so a zero total or a zero residue leaves both at 0. dIva
            ' is written only when Scorporo runs; otherwise the caller's value is kept.
            dImponibOut = 0
            dImponibValOut = 0

            If nValuta = 0 Then
                ' When the total is 0 the row loop is skipped and the residue stays 0.
                dResiduo = NTSCDec(dTotDoc)
                If dResiduo <> 0 Then
                    For i = 0 To dsShared.Tables("MOVIVA").Rows.Count - 1
                        dTotImpRighe = dTotImpRighe + NTSCDec(dsShared.Tables("MOVIVA").Rows(i).Item("mi_imponib"))
                        dTotIvaRighe = dTotIvaRighe + NTSCDec(dsShared.Tables("MOVIVA").Rows(i).Item("mi_importo"))
                    Next
                    ' With one register, both the taxable and the VAT of existing rows are
                    ' subtracted. With a second register only the taxable is, so its VAT stays in
                    ' the residue. Example: total 122, rows with taxable 50 and VAT 11, single
                    ' register, gives 122 - 61 = 61.
                    If nRegiva2 = 0 Then
                        dResiduo = ArrDbl(dResiduo - (dTotImpRighe + dTotIvaRighe), oCldPrin.TrovaNdec(0))
                    Else
                        dResiduo = ArrDbl(dResiduo - dTotImpRighe, oCldPrin.TrovaNdec(0))
                    End If
                End If
                ' Without the split below, the whole residue is reported as taxable.
                If dResiduo <> 0 Then dImponibOut = dResiduo
                ' Scorporo splits the residue into taxable (dImponib) and VAT (dIva) using the
                ' rate of nCodiva. It runs here even when the residue is 0.
                If nRegiva2 = 0 And strMargine = "N" Then
                    oCldPrin.Scorporo(dResiduo, nCodiva, dImponib, dIva, oApp.NDecImporti)
                    dImponibOut = dImponib
                End If
            Else
                ' In foreign currency both taxable and VAT of the rows are always subtracted,
                ' whatever nRegiva2 is, and nothing runs when the total is 0.
                dResiduo = NTSCDec(dTotdocval)
                If dResiduo <> 0 Then
                    For i = 0 To dsShared.Tables("MOVIVA").Rows.Count - 1
                        dTotImpRighe = dTotImpRighe + NTSCDec(dsShared.Tables("MOVIVA").Rows(i).Item("mi_imponibval"))
                        dTotIvaRighe = dTotIvaRighe + NTSCDec(dsShared.Tables("MOVIVA").Rows(i).Item("mi_impval"))
                    Next
                    dResiduo = ArrDbl(dResiduo - (dTotImpRighe + dTotIvaRighe), oCldPrin.TrovaNdec(0))
                    If dResiduo <> 0 Then
                        dImponibValOut = dResiduo
                        ' The base-currency taxable is derived from the foreign amount with the
                        ' registration date and dCambio.
                        dImponibOut = oCldPrin.ConvImpValuta(strDittaCorrente, False, dImponibValOut, nValuta, NTSCDate(strDatreg), dCambio, False)
                    End If
                    If nRegiva2 = 0 And strMargine = "N" Then
                        ' After the split, the foreign taxable is replaced and the base value is
                        ' converted again from it.
                        oCldPrin.Scorporo(dResiduo, nCodiva, dImponib, dIva, oApp.NDecImporti)
                        dImponibValOut = dImponib
                        dImponibOut = oCldPrin.ConvImpValuta(strDittaCorrente, False, dImponibValOut, nValuta, NTSCDate(strDatreg), dCambio, False)
                    End If
                End If
            End If

        Catch ex As Exception

            If GestErrorCallThrow() Then

                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

            End If

            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Sub

#Region " Metodi inizializzazione tabelle"

    Public Overridable Sub SetDefaultValueMOVIVA(ByRef ds As DataSet)

        Try

            'Structure della tabella della testata
            oCldPrin.SetTableDefaultValueFromDB("MOVIVA", ds)

            ' After the database defaults are loaded, these columns are set to neutral values
            ' (zeros, empty strings, "N" flags, a fixed early date) so new rows never start null
            ' in them.
            With ds.Tables("MOVIVA")

                .Columns("codditt").DefaultValue = strDittaCorrente
                .Columns("mi_riga").DefaultValue = 0
                .Columns("mi_conto").DefaultValue = 0
                .Columns("mi_darave").DefaultValue = ""
                .Columns("mi_codiva").DefaultValue = 0
                .Columns("mi_aliqiva").DefaultValue = 0
                .Columns("mi_importo").DefaultValue = 0
                .Columns("mi_impval").DefaultValue = 0
                .Columns("mi_tipacq").DefaultValue = "N"
                .Columns("mi_indetr").DefaultValue = 0
                .Columns("mi_imponib").DefaultValue = 0
                .Columns("mi_imponibval").DefaultValue = 0
                .Columns("mi_dtcomiva").DefaultValue = IntSetDate("01/01/1900")
                .Columns("mi_dtcomplaf").DefaultValue = IntSetDate("01/01/1900")
                .Columns("xx_descr1").DefaultValue = ""
                .Columns("xx_desciva").DefaultValue = ""
                .Columns("mi_codagr").DefaultValue = 0
                .Columns("mi_flcee").DefaultValue = ""
                .Columns("mi_flrsm1").DefaultValue = ""
                .Columns("mi_flrsm2").DefaultValue = ""
                'Impostare il default del campo mi_rivend a No per non creare problemi nel calcolo
                '(mi_rivend non è un campo proveniente dal db quindi non si ha il default da NT)
                .Columns("mi_rivend").DefaultValue = "N"
                .Columns("mi_mista").DefaultValue = "N"
                .Columns("mi_codforf").DefaultValue = 0
                .Columns("mi_topagr").DefaultValue = 0
                .Columns("mi_nospes").DefaultValue = "N"
            End With

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

            End If

            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Sub

#End Region

#Region " Metodi gestione record tabella"

    Public Overridable Sub OnAddNewRowMOVIVA(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Try
            ' Incremented before assignment, so mi_riga stays positive and the new row passes the
            ' mi_riga > 0 filter in TestPreSalvaRigaIva.
            gnCrigheiva = gnCrigheiva + 1

            e.Row("mi_riga") = gnCrigheiva
            ' Every new row starts on register 1's account, sign, register and protocol; register
            ' 2 values are never copied into the row.
            e.Row("mi_conto") = lCurContiva1
            e.Row("mi_darave") = strSegnoContiva1

            e.Row("mi_tregiva") = strTregiva1
            e.Row("mi_nregiva") = nRegiva1
            e.Row("mi_alfpro") = strAlfpro1
            e.Row("mi_numpro") = nNumpro1

            If NTSCStr(e.Row("mi_flcee")) = "" Then
                e.Row("mi_flcee") = IIf((strTipsogContoCf = "R" Or strTipsogContoCf = "I") And NTSCStr(dttDitta.Rows(0).Item("tb_azstato")) <> "RSM", " ", "M").ToString
            End If
            If NTSCStr(e.Row("mi_flrsm1")) = "" Then
                ' If either register is "A", mi_flrsm1 is "O". Otherwise type R outside "RSM" gets
                ' " " and all others get "O".
                If strTregiva1 = "A" Or strTregiva2 = "A" Then
                    e.Row("mi_flrsm1") = "O"
                Else
                    e.Row("mi_flrsm1") = IIf(strTipsogContoCf = "R" And NTSCStr(dttDitta.Rows(0).Item("tb_azstato")) <> "RSM", " ", "O").ToString
                End If
            End If
            If NTSCStr(e.Row("mi_flrsm2")) = "" Then
                ' This mirrors mi_flrsm1: outside register "A" the value is always "A", and with
                ' register "A" only type R outside "RSM" gets " ".
                If strTregiva1 = "A" Or strTregiva2 = "A" Then
                    e.Row("mi_flrsm2") = IIf(strTipsogContoCf = "R" And NTSCStr(dttDitta.Rows(0).Item("tb_azstato")) <> "RSM", " ", "A").ToString
                Else
                    e.Row("mi_flrsm2") = "A"
                End If
            End If

            'Chiave della tabella delle righe
            e.Row("codditt") = strDittaCorrente

            e.Row("mi_integr") = strPnint
            e.Row("mi_datreg") = NTSCDate(strDatreg)
            e.Row("mi_numreg") = lNumeroReg
            If bRegsubollato Then
                e.Row("mi_prodef") = "D"
            Else
                e.Row("mi_prodef") = "P"
            End If
            e.Row("mi_dtcomiva") = NTSCDate(strDtcomiva)
            e.Row("mi_dtcomplaf") = NTSCDate(strDtcomplaf)

        Catch ex As Exception

            ' On failure the flag is cleared before the error is thrown or reported.
            bNonValidare = False

            If GestErrorCallThrow() Then

                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

            End If

            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Sub

    Public Overridable Function TestPreSalvaRigaIva() As Boolean
        Dim adrIva() As DataRow = Nothing
        Dim lCiclo As Integer = 0

        Try

            ' Only added or modified rows with a positive mi_riga are checked; unchanged and
            ' deleted rows are not.
            adrIva = dsShared.Tables("MOVIVA").Select("mi_riga > 0", Nothing, DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)

            For lCiclo = 0 To adrIva.Length - 1
                'IVA
                If NTSCInt(adrIva(lCiclo).Item("mi_codiva")) = 0 Then
                    ' Validation stops at the first failing row and returns False without
                    ' accepting changes, so the rows keep their Added/Modified state and are
                    ' checked again on the next call.
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128010482721860000, "Il codice IVA deve essere diverso da 0")))
                    TestPreSalvaRigaIva = False
                    Exit Function
                End If

                If NTSCInt(adrIva(lCiclo).Item("mi_conto")) = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128010484629402912, "Il conto IVA deve essere diverso da 0")))
                    TestPreSalvaRigaIva = False
                    Exit Function
                End If

            Next

            ' Once all rows pass, AcceptChanges marks them Unchanged and removes rows marked as
            ' deleted, so later calls do not check them again.
            dsShared.Tables("MOVIVA").AcceptChanges()

            Return True

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

            End If

            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Function

#End Region

End Class
