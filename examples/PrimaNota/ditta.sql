-- Demo company PROVA of the example (load after src/db/schema.sql).

-- == Company ==
insert into tabanaz (codditt, tb_azragsoc, tb_azcodpcon, tb_azprofes, tb_azstato, tb_escomp, tb_escompp)
values ('PROVA', 'Prova S.r.l.', 'PCON', 'N', 'ITA', 2026, 2025);
insert into anaditac (codditt, ac_percint, ac_gesived, ac_flrifboi, ac_cespint, ac_flgiobol)
values ('PROVA', 'S', 'N', 'S', 'N', 'S');
insert into anaditacs (codditt, acs_cespint, acs_tipoamcont) values ('PROVA', 'N', 'F');
insert into tabpecg (codditt, tb_codpecg, tb_contivasplit, tb_contrivasplit) values ('PROVA', 1, 0, 10);
insert into tabpece (codditt, tb_codpece, tb_rilevplus) values ('PROVA', 1, 'V');
insert into tabesco (codditt, tb_codesco, tb_desesco, tb_dtineser, tb_dtfieser)
values ('PROVA', 2025, 'Esercizio 2025', '2025-01-01', '2025-12-31'),
       ('PROVA', 2026, 'Esercizio 2026', '2026-01-01', '2026-12-31');
insert into tabcontr (codditt, tb_codcontr, tb_descontr, tb_conto) values ('PROVA', 10, 'IVA split payment', 2702);

-- == Accounts ==
insert into anagra (codditt, an_conto, an_descr1, an_tipo) values
  ('PROVA', 2702, 'Erario c/IVA split payment', 'S');
insert into anagra (codditt, an_conto, an_descr1, an_tipo, an_pariva, an_codfis, an_partite, an_scaden) values
  ('PROVA', 1000, 'Cassa', 'S', '', '', 'N', 'N'),
  ('PROVA', 1010, 'Banca c/c', 'S', '', '', 'N', 'N'),
  ('PROVA', 1020, 'Spese generali', 'S', '', '', 'N', 'N'),
  ('PROVA', 1300, 'Erario c/IVA a debito', 'S', '', '', 'N', 'N'),
  ('PROVA', 1400, 'Ricavi vendite', 'S', '', '', 'N', 'N'),
  ('PROVA', 11001, 'Rossi S.p.A.', 'C', '01234567890', '01234567890', 'N', 'N'),
  ('PROVA', 11501, 'Bianchi S.r.l.', 'F', '09876543210', 'BNCMRA80A01H501U', 'N', 'N');

-- == Registrations ==
insert into tabcauc (codditt, tb_codcauc, tb_descauc, tb_codpcon) values
  ('PROVA', 1, 'Giroconto', ''),
  ('PROVA', 2, 'Versamento in banca', 'PCON');
insert into tabcauc (codditt, tb_codcauc, tb_descauc, tb_codpcon, tb_tipreg, tb_numregi, tb_contiva, tb_segnoiva, tb_obbddoc, tb_obbndoc)
values ('PROVA', 10, 'Fattura di vendita', 'PCON', 'V', 10, 1300, 'A', 'S', 'S');
insert into tabatti (codditt, tb_codatti, tb_desatti) values ('PROVA', 20, 'Vendite al dettaglio');
insert into tabduri (codditt, tb_tiporeg, tb_nreg, tb_anno, tb_desregi, tb_ucodatti) values ('PROVA', 'V', 10, 2026, 'Registro vendite dettaglio', 20);
insert into tabciva (codditt, tb_codciva, tb_desciva, tb_aliq) values ('PROVA', 1, 'Aliquota 22%', 22);
insert into caucset (codditt, cs_codcauc, cs_riga, cs_order, cs_tcd, cs_cd, cs_darave, cs_descauc) values
  ('PROVA', 2, 1, 1, 'S', 1010, 'D', 'Versamento in banca'),
  ('PROVA', 2, 2, 2, 'S', 1000, 'A', 'Versamento in banca'),
  ('PROVA', 10, 1, 1, 'C', 0, 'D', 'Fattura di vendita'),
  ('PROVA', 10, 2, 2, 'S', 1400, 'A', 'Fattura di vendita');
insert into prinot (codditt, pn_datreg, pn_numreg, pn_riga, pn_escomp, pn_causale, pn_descauc, pn_descr, pn_conto, pn_controp,
                    pn_darave, pn_dare, pn_avere, pn_importo, pn_csriga, pn_dtvaluta, pn_datini, pn_datfin) values
  ('PROVA', '2026-01-15', 1, 1, 2026, 2, 'Versamento in banca', 'Versamento contanti', 1010, 1000, 'D', 500, 0, 500, 1,
   '2026-01-15', '2026-01-15', '2026-01-15'),
  ('PROVA', '2026-01-15', 1, 2, 2026, 2, 'Versamento in banca', 'Versamento contanti', 1000, 1010, 'A', 0, 500, -500, 2,
   '2026-01-15', '2026-01-15', '2026-01-15');
insert into tabnuma (codditt, tb_numtipo, tb_numserie, tb_numanno, tb_numprog) values ('PROVA', 'PN', ' ', 2026, 1);

-- == VAT ==
insert into anagra (codditt, an_conto, an_descr1, an_tipo) values
  ('PROVA', 2100, 'Erario c/IVA vendite', 'S'),
  ('PROVA', 2110, 'Erario c/IVA acquisti', 'S'),
  ('PROVA', 2120, 'Erario c/IVA vendite reverse charge', 'S'),
  ('PROVA', 2200, 'Ricavi di vendita', 'S'),
  ('PROVA', 2210, 'Acquisti di merci', 'S');
insert into anagra (codditt, an_conto, an_descr1, an_tipo, an_codese) values
  ('PROVA', 12001, 'Neri Distribuzione S.p.A.', 'C', 22),
  ('PROVA', 12002, 'Bianchi Export S.r.l.', 'C', 8),
  ('PROVA', 12501, 'Verdi Forniture S.r.l.', 'F', 10);
insert into tabciva (codditt, tb_codciva, tb_desciva, tb_aliq, tb_inded, tb_tipiva, tb_revcharge) values
  ('PROVA', 8, 'Non imponibile art. 8 c. 2', 0, 0, 3, 'N'),
  ('PROVA', 10, 'IVA 10%', 10, 0, 1, 'N'),
  ('PROVA', 22, 'IVA 22%', 22, 0, 1, 'N'),
  ('PROVA', 40, 'IVA 22% indetraibile 40%', 22, 40, 1, 'N'),
  ('PROVA', 41, 'IVA 22% reverse charge', 22, 0, 1, 'S');
insert into tabatti (codditt, tb_codatti, tb_desatti, tb_beniusat) values
  ('PROVA', 1, 'Commercio all''ingrosso', 'N'),
  ('PROVA', 2, 'Commercio di beni usati', 'S');
insert into tabatti (codditt, tb_codatti, tb_desatti, tb_prorata, tb_aliqesen, tb_atmentri) values
  ('PROVA', 3, 'Autotrasporto con pro-rata', 'P', 20, 'T');
insert into tabtacq (codditt, tb_codtacq, tb_destacq) values
  ('PROVA', 'N', 'Acquisti normali'),
  ('PROVA', 'R', 'Beni destinati alla rivendita');
insert into tabduri (codditt, tb_tiporeg, tb_nreg, tb_anno, tb_desregi, tb_ucodatti, tb_serfatt) values
  ('PROVA', 'V', 1, 2026, 'Registro vendite', 1, 'RC'),
  ('PROVA', 'A', 1, 2025, 'Registro acquisti', 1, ' '),
  ('PROVA', 'A', 1, 2026, 'Registro acquisti', 1, ' '),
  ('PROVA', 'V', 2, 2026, 'Registro vendite beni usati', 2, ' '),
  ('PROVA', 'V', 9, 2026, 'Registro vendite senza attività', 0, ' ');
insert into tabduri (codditt, tb_tiporeg, tb_nreg, tb_anno, tb_desregi, tb_ucodatti, tb_regautotr) values
  ('PROVA', 'A', 3, 2026, 'Registro acquisti autotrasporto', 3, 'S');
insert into tabcauc (codditt, tb_codcauc, tb_descauc, tb_tipreg, tb_numregi, tb_contiva, tb_segnoiva,
                     tb_tipreg2, tb_numregi2, tb_contiva2, tb_segnoiva2, tb_obbndoc, tb_tdociva) values
  ('PROVA', 101, 'Fattura di vendita', 'V', 1, 2100, 'A', ' ', 0, 0, 'A', 'S', '1'),
  ('PROVA', 102, 'Fattura di acquisto', 'A', 1, 2110, 'D', ' ', 0, 0, 'A', 'S', '1'),
  ('PROVA', 103, 'Fattura di acquisto reverse charge', 'A', 1, 2110, 'D', 'V', 1, 2120, 'A', 'S', '1'),
  ('PROVA', 106, 'Fattura di acquisto estero', 'A', 1, 2110, 'D', 'V', 1, 2120, 'A', 'S', '1'),
  ('PROVA', 107, 'Fattura di vendita beni usati', 'V', 2, 2100, 'A', ' ', 0, 0, 'A', 'S', '1'),
  ('PROVA', 111, 'Autofattura reverse charge senza protocollo obbligatorio', 'A', 1, 2110, 'D', 'V', 1, 2120, 'A', 'N', '1');
update tabcauc set tb_tipmov = 'E' where codditt = 'PROVA' and tb_codcauc = 106;
insert into caucset (codditt, cs_codcauc, cs_riga, cs_order, cs_tcd, cs_cd, cs_darave, cs_descauc) values
  ('PROVA', 101, 1, 1, 'C', 0, 'D', 'Cliente'),
  ('PROVA', 101, 2, 2, 'S', 2200, 'A', 'Ricavi'),
  ('PROVA', 102, 1, 1, 'F', 0, 'A', 'Fornitore'),
  ('PROVA', 102, 2, 2, 'S', 2210, 'D', 'Acquisti'),
  ('PROVA', 103, 1, 1, 'F', 0, 'A', 'Fornitore'),
  ('PROVA', 103, 2, 2, 'S', 2210, 'D', 'Acquisti'),
  ('PROVA', 106, 1, 1, 'F', 0, 'A', 'Fornitore'),
  ('PROVA', 106, 2, 2, 'S', 2210, 'D', 'Acquisti'),
  ('PROVA', 107, 1, 1, 'C', 0, 'D', 'Cliente'),
  ('PROVA', 107, 2, 2, 'S', 2200, 'A', 'Ricavi'),
  ('PROVA', 111, 1, 1, 'F', 0, 'A', 'Fornitore'),
  ('PROVA', 111, 2, 2, 'S', 2210, 'D', 'Acquisti');
insert into dichint (codditt, di_tipo, di_anno, di_numero, di_conto, di_datini, di_datfin, di_impmaxplaf) values
  ('PROVA', 'C', 2026, 1, 12002, '2026-01-01', '2026-12-31', 5000);

-- Deferred VAT (esigibilità differita): the invoice (tipmov O) and its collection (tipmov Q).
insert into anagra (codditt, an_conto, an_descr1, an_tipo) values
  ('PROVA', 2130, 'Erario c/IVA a esigibilità differita', 'S');
insert into tabcauc (codditt, tb_codcauc, tb_descauc, tb_tipmov, tb_tipreg, tb_numregi, tb_contiva, tb_segnoiva, tb_obbndoc, tb_tdociva) values
  ('PROVA', 104, 'Fattura di vendita IVA differita', 'O', 'V', 1, 2130, 'A', 'S', '1'),
  ('PROVA', 105, 'Incasso fattura IVA differita', 'Q', ' ', 0, 0, 'D', 'N', ' '),
  ('PROVA', 108, 'Nota di credito IVA differita', 'Q', 'V', 1, 2130, 'D', 'S', '2'),
  ('PROVA', 109, 'Fattura di vendita IVA per cassa', 'C', 'V', 1, 2100, 'A', 'S', '1');
insert into tabcauc (codditt, tb_codcauc, tb_descauc, tb_tipreg, tb_numregi, tb_contiva, tb_segnoiva, tb_obbndoc, tb_gestdtciva) values
  ('PROVA', 110, 'Fattura di acquisto autotrasporto', 'A', 3, 2110, 'D', 'S', 'R');
insert into caucset (codditt, cs_codcauc, cs_riga, cs_order, cs_tcd, cs_cd, cs_darave, cs_descauc) values
  ('PROVA', 104, 1, 1, 'C', 0, 'D', 'Cliente'),
  ('PROVA', 104, 2, 2, 'S', 2200, 'A', 'Ricavi'),
  ('PROVA', 105, 1, 1, 'C', 0, 'A', 'Cliente'),
  ('PROVA', 105, 2, 2, 'S', 1010, 'D', 'Banca'),
  ('PROVA', 108, 1, 1, 'C', 0, 'A', 'Cliente'),
  ('PROVA', 108, 2, 2, 'S', 2200, 'D', 'Storno ricavi'),
  ('PROVA', 109, 1, 1, 'C', 0, 'D', 'Cliente'),
  ('PROVA', 109, 2, 2, 'S', 2200, 'A', 'Ricavi'),
  ('PROVA', 110, 1, 1, 'F', 0, 'A', 'Fornitore'),
  ('PROVA', 110, 2, 2, 'S', 2210, 'D', 'Acquisti');

-- == Currency ==
insert into tabvalu (tb_codvalu, tb_desvalu, tb_ndec, tb_divmol) values
  (1, 'USD', 2, 'M'),
  (2, 'CHF', 2, 'M');
insert into cambi (cb_codvalu, cb_datcamb, cb_cambio) values
  (1, '2026-01-01', 1.25),
  (1, '2026-03-01', 1.2),
  (2, '2026-01-01', 1.05);
insert into anagra (codditt, an_conto, an_descr1, an_tipo, an_valuta) values
  ('PROVA', 12003, 'Smith Inc.', 'C', 1);

-- == Open items ==
-- Customers/suppliers with open items, bank/cash, revenue, VAT, write-off and exchange-difference accounts.
insert into anagra (codditt, an_conto, an_descr1, an_tipo, an_partite, an_scaden, an_codpag, an_codnost) values
  ('PROVA', 13001, 'Rossi Mario S.p.A.', 'C', 'S', 'S', 201, '000123'),
  ('PROVA', 13002, 'Bianchi Forniture S.r.l.', 'F', 'S', 'S', 201, '010123456'),
  ('PROVA', 3001, 'Banca c/c', 'S', 'N', 'N', 0, ''),
  ('PROVA', 3002, 'Cassa contanti', 'S', 'N', 'N', 0, ''),
  ('PROVA', 3010, 'Ricavi vendite', 'S', 'N', 'N', 0, ''),
  ('PROVA', 3020, 'Erario c/IVA vendite', 'S', 'N', 'N', 0, ''),
  ('PROVA', 3030, 'Abbuoni attivi', 'S', 'N', 'N', 0, ''),
  ('PROVA', 3031, 'Abbuoni passivi', 'S', 'N', 'N', 0, ''),
  ('PROVA', 3040, 'Utili su cambi', 'S', 'N', 'N', 0, ''),
  ('PROVA', 3041, 'Perdite su cambi', 'S', 'N', 'N', 0, ''),
  ('PROVA', 3021, 'Erario c/IVA acquisti', 'S', 'N', 'N', 0, ''),
  ('PROVA', 3050, 'Acquisti merci', 'S', 'N', 'N', 0, '');
update tabpecg set tb_conabat = 3030, tb_conabpa = 3031, tb_condcat = 3040, tb_condcpa = 3041 where codditt = 'PROVA' and tb_codpecg = 1;
insert into tabpaga (codditt, tb_codpaga, tb_despaga, tb_tippaga, tb_codstpg) values
  ('PROVA', 201, 'Rimessa diretta', 3, 1),
  ('PROVA', 202, 'Ri.Ba. 30/60 gg', 1, 2);
insert into tabciva (codditt, tb_codciva, tb_desciva, tb_aliq) values ('PROVA', 50, 'IVA 22%', 22);
insert into tabatti (codditt, tb_codatti, tb_desatti) values ('PROVA', 50, 'Commercio');
insert into tabduri (codditt, tb_tiporeg, tb_nreg, tb_anno, tb_desregi, tb_ucodatti)
values ('PROVA', 'V', 5, 2026, 'Registro vendite scadenze', 50);
insert into tabnuma (codditt, tb_numtipo, tb_numserie, tb_numanno, tb_numprog) values ('PROVA', 'P', 'V 005', 2026, 1);
-- Causals: 201 sales invoice (VAT), 202 collection of open items, 203 payment of open items, 204 advance from a customer, 205 purchase invoice (VAT, on the purchase register of the VAT section).
insert into tabcauc (codditt, tb_codcauc, tb_descauc, tb_tipmov, tb_tipreg, tb_numregi, tb_contiva, tb_segnoiva) values
  ('PROVA', 201, 'Fattura di vendita', ' ', 'V', 5, 3020, 'A'),
  ('PROVA', 202, 'Incasso da cliente', 'X', ' ', 0, 0, 'D'),
  ('PROVA', 203, 'Pagamento a fornitore', 'X', ' ', 0, 0, 'D');
insert into tabcauc (codditt, tb_codcauc, tb_descauc, tb_flacconto) values ('PROVA', 204, 'Acconto da cliente', 'S');
insert into tabcauc (codditt, tb_codcauc, tb_descauc, tb_tipreg, tb_numregi, tb_contiva, tb_segnoiva) values ('PROVA', 205, 'Fattura di acquisto', 'A', 1, 3021, 'D');
insert into caucset (codditt, cs_codcauc, cs_riga, cs_order, cs_tcd, cs_cd, cs_darave, cs_descauc, cs_tipoop) values
  ('PROVA', 201, 1, 1, 'C', 0, 'D', 'Fattura di vendita', 0),
  ('PROVA', 201, 2, 2, 'S', 3010, 'A', 'Fattura di vendita', 0),
  ('PROVA', 202, 1, 1, 'C', 0, 'A', 'Incasso da cliente', 2),
  ('PROVA', 202, 2, 2, ' ', 0, ' ', 'Abbuono', 0),
  ('PROVA', 202, 3, 3, 'S', 3001, 'D', 'Incasso da cliente', 0),
  ('PROVA', 203, 1, 1, 'F', 0, 'D', 'Pagamento a fornitore', 2),
  ('PROVA', 203, 2, 2, ' ', 0, ' ', 'Abbuono', 0),
  ('PROVA', 203, 3, 3, 'S', 3001, 'A', 'Pagamento a fornitore', 0),
  ('PROVA', 205, 1, 1, 'F', 0, 'A', 'Fattura di acquisto', 0),
  ('PROVA', 205, 2, 2, 'S', 3050, 'D', 'Fattura di acquisto', 0);
-- Demo invoice 1/2026 to Rossi (registration 20/01/2026 n. 201, protocol 1 of register V5): 1000 + VAT 220, partita 2026/ /1 in two instalments.
insert into prinot (codditt, pn_datreg, pn_numreg, pn_riga, pn_escomp, pn_causale, pn_descauc, pn_descr, pn_conto, pn_controp,
                    pn_darave, pn_dare, pn_avere, pn_importo, pn_datdoc, pn_numdoc, pn_annpar, pn_numpar, pn_partite, pn_scadenz,
                    pn_tregiva, pn_nregiva, pn_numpro, pn_contocf, pn_csriga) values
  ('PROVA', '2026-01-20', 201, 1, 2026, 201, 'Fattura di vendita', 'Fattura 1 del 20/01/2026', 13001, 3010, 'D', 1220, 0, 1220, '2026-01-20', 1, 2026, 1, 'S', 'S', 'V', 5, 1, 13001, 1),
  ('PROVA', '2026-01-20', 201, 2, 2026, 201, 'Fattura di vendita', 'Fattura 1 del 20/01/2026', 3010, 13001, 'A', 0, 1000, -1000, '2026-01-20', 1, 2026, 1, 'N', 'N', ' ', 0, 1, 13001, 0);
insert into moviva (codditt, mi_datreg, mi_numreg, mi_riga, mi_conto, mi_contocf, mi_controp, mi_darave, mi_codiva, mi_aliqiva,
                    mi_imponib, mi_importo, mi_tregiva, mi_nregiva, mi_numpro, mi_datdoc, mi_numdoc, mi_datreg3, mi_flcee, mi_flrsm1, mi_flrsm2) values
  ('PROVA', '2026-01-20', 201, 1, 3020, 13001, 3010, 'A', 50, 22, 1000, 220, 'V', 5, 1, '2026-01-20', 1, '2026-01-20', 'M', 'O', 'N');
-- Its VAT row's journal line (made anew at each save, out of the grid), so the invoice balances.
insert into prinot (codditt, pn_datreg, pn_numreg, pn_riga, pn_escomp, pn_causale, pn_descauc, pn_descr, pn_conto, pn_controp,
                    pn_darave, pn_dare, pn_avere, pn_importo, pn_datdoc, pn_numdoc, pn_tregiva, pn_nregiva, pn_numpro, pn_contocf,
                    pn_rigaiva, pn_codiva, pn_aliqiva, pn_imponib) values
  ('PROVA', '2026-01-20', 201, 3, 2026, 201, 'Fattura di vendita', 'Fattura 1 del 20/01/2026', 3020, 13001, 'A', 0, 220, -220, '2026-01-20', 1, 'V', 5, 1, 13001, 1, 50, 22, 1000);
insert into scaden (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata, sc_datreg, sc_numreg, sc_datsca, sc_causale,
                    sc_darave, sc_importo, sc_importoda, sc_impfat, sc_datdoc, sc_numdoc, sc_codpaga, sc_tippaga, sc_codstpg) values
  ('PROVA', 13001, 2026, ' ', 1, 1, '2026-01-20', 201, '2026-02-28', 201, 'D', 610, 610, 1220, '2026-01-20', 1, 201, 3, 1),
  ('PROVA', 13001, 2026, ' ', 1, 2, '2026-01-20', 201, '2026-03-31', 201, 'D', 610, 610, 1220, '2026-01-20', 1, 201, 3, 1);
-- Ri.Ba.: customer Verdi (3101) pays invoice 26 by bank receipt (Ri.Ba.). The emission registration moved its two
-- instalments to the customers' c/RB account (3102) against the bank's bills account (3103), and both are on the
-- bank list 2026/1 (effdist). Causals: 260 invoice (no VAT), 261 emission of bills (tb_cauemef), 262 collection of
-- a Ri.Ba. list (closes c/RB with the customer).
insert into anagra (codditt, an_conto, an_descr1, an_tipo, an_partite, an_scaden, an_codpag) values
  ('PROVA', 3101, 'Verdi Ri.Ba. S.r.l.', 'C', 'S', 'S', 202),
  ('PROVA', 3102, 'Clienti c/RB', 'C', 'S', 'S', 202),
  ('PROVA', 3103, 'Banca c/effetti SBF', 'S', 'N', 'N', 0);
insert into tabcauc (codditt, tb_codcauc, tb_descauc, tb_tipmov, tb_segnoiva) values
  ('PROVA', 260, 'Fattura Ri.Ba.', ' ', 'D'),
  ('PROVA', 261, 'Emissione effetti Ri.Ba.', ' ', 'D'),
  ('PROVA', 262, 'Incasso distinta Ri.Ba.', 'X', 'D');
update tabpecg set tb_cauemef = 261 where codditt = 'PROVA' and tb_codpecg = 1;
insert into caucset (codditt, cs_codcauc, cs_riga, cs_order, cs_tcd, cs_cd, cs_darave, cs_descauc, cs_tipoop) values
  ('PROVA', 262, 1, 1, 'C', 0, 'D', 'Incasso distinta Ri.Ba.', 2),
  ('PROVA', 262, 2, 2, ' ', 0, ' ', 'Abbuono', 0);
insert into prinot (codditt, pn_datreg, pn_numreg, pn_riga, pn_escomp, pn_causale, pn_descauc, pn_descr, pn_conto, pn_controp,
                    pn_darave, pn_dare, pn_avere, pn_importo, pn_datdoc, pn_numdoc, pn_annpar, pn_numpar, pn_partite, pn_scadenz) values
  ('PROVA', '2026-01-25', 261, 1, 2026, 260, 'Fattura Ri.Ba.', 'Fattura 26 del 25/01/2026', 3101, 3010, 'D', 1220, 0, 1220, '2026-01-25', 26, 2026, 26, 'S', 'S'),
  ('PROVA', '2026-01-25', 261, 2, 2026, 260, 'Fattura Ri.Ba.', 'Fattura 26 del 25/01/2026', 3010, 3101, 'A', 0, 1220, -1220, '2026-01-25', 26, 0, 0, 'N', 'N'),
  ('PROVA', '2026-02-05', 262, 1, 2026, 261, 'Emissione effetti Ri.Ba.', 'Distinta 1/2026', 3103, 3102, 'D', 1220, 0, 1220, '2026-01-25', 26, 0, 0, 'N', 'N'),
  ('PROVA', '2026-02-05', 262, 2, 2026, 261, 'Emissione effetti Ri.Ba.', 'Distinta 1/2026', 3102, 3103, 'A', 0, 1220, -1220, '2026-01-25', 26, 2026, 26, 'S', 'S');
insert into scaden (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata, sc_datreg, sc_numreg, sc_datsca, sc_causale,
                    sc_darave, sc_importo, sc_importoda, sc_impfat, sc_datdoc, sc_numdoc, sc_codpaga, sc_tippaga, sc_codstpg,
                    sc_controp, sc_fldis, sc_dtdist, sc_anndist, sc_numdist) values
  ('PROVA', 3101, 2026, ' ', 26, 1, '2026-01-25', 261, '2026-02-28', 260, 'D', 610, 610, 1220, '2026-01-25', 26, 202, 1, 2, 3102, 'S', '2026-02-05', 2026, 1),
  ('PROVA', 3101, 2026, ' ', 26, 2, '2026-01-25', 261, '2026-03-31', 260, 'D', 610, 610, 1220, '2026-01-25', 26, 202, 1, 2, 3102, 'S', '2026-02-05', 2026, 1),
  ('PROVA', 3102, 2026, ' ', 26, 1, '2026-02-05', 262, '2026-02-28', 261, 'A', -610, 610, 1220, '2026-01-25', 26, 202, 1, 2, 3101, 'S', '2026-02-05', 2026, 1),
  ('PROVA', 3102, 2026, ' ', 26, 2, '2026-02-05', 262, '2026-03-31', 261, 'A', -610, 610, 1220, '2026-01-25', 26, 202, 1, 2, 3101, 'S', '2026-02-05', 2026, 1);
insert into effdist (codditt, ed_anndist, ed_numdist, ed_conto, ed_annpar, ed_alfpar, ed_numpar, ed_numrata, ed_importo) values
  ('PROVA', 2026, 1, 3101, 2026, ' ', 26, 1, 610),
  ('PROVA', 2026, 1, 3101, 2026, ' ', 26, 2, 610);

-- == Withholding and professionals ==
-- PROVA: a professional supplier who is a withholding payee (percipiente), his fee-note and payment causals.
insert into anagra (codditt, an_conto, an_descr1, an_tipo, an_totcron) values
  ('PROVA', 4001, 'Compensi professionali', 'S', 0),
  ('PROVA', 4002, 'Erario c/ritenute da versare', 'S', 0),
  ('PROVA', 4003, 'Banca Popolare c/c', 'S', 16),
  ('PROVA', 14001, 'Avv. Mario Rossi', 'F', 0),
  ('PROVA', 14002, 'Geom. Carlo Neri', 'F', 0);
insert into percip (codditt, pe_codper, pe_conto, pe_descr, pe_7tipo, pe_7cdcau, pe_7perimp, pe_7perrit, pe_7percom, pe_7perpre)
values ('PROVA', 1, 14001, 'Avv. Mario Rossi', 1, 1, 100, 20, 0, 0);
insert into tabtrib (codditt, tb_codtrib, tb_destrib) values ('PROVA', '1040', 'Ritenute su redditi di lavoro autonomo');
insert into tabcaus (codditt, tb_codcaus, tb_anno, tb_descaus, tb_codtri) values
  ('PROVA', 1, 2025, 'A - Prestazioni di lavoro autonomo', '1040'),
  ('PROVA', 1, 2026, 'A - Prestazioni di lavoro autonomo', '1040');
insert into tabcauc (codditt, tb_codcauc, tb_descauc, tb_tdociva) values
  ('PROVA', 300, 'Notula professionista', '1'),
  ('PROVA', 301, 'Pagamento compenso professionista', '1');
-- A professional's purchase invoice on the purchase register A 1 (VAT section).
insert into anagra (codditt, an_conto, an_descr1, an_tipo) values ('PROVA', 4004, 'IVA su acquisti', 'S');
insert into tabciva (codditt, tb_codciva, tb_desciva, tb_aliq) values ('PROVA', 60, 'IVA 22% acquisti', 22);
insert into tabcauc (codditt, tb_codcauc, tb_descauc, tb_tipreg, tb_numregi, tb_contiva, tb_segnoiva, tb_tdociva)
values ('PROVA', 302, 'Fattura professionista', 'A', 1, 4004, 'D', '1');
insert into caucset (codditt, cs_codcauc, cs_riga, cs_order, cs_tcd, cs_cd, cs_darave, cs_descauc, cs_tipmovr) values
  ('PROVA', 300, 1, 1, 'F', 0, 'A', 'Notula professionista', 1),
  ('PROVA', 300, 2, 2, ' ', 4001, 'D', 'Notula professionista', 0),
  ('PROVA', 301, 1, 1, 'F', 0, 'D', 'Pagamento compenso', 2),
  ('PROVA', 301, 2, 2, ' ', 4003, 'A', 'Pagamento compenso', 0),
  ('PROVA', 301, 3, 3, ' ', 4002, 'A', 'Pagamento compenso', 0),
  ('PROVA', 302, 1, 1, 'F', 0, 'A', 'Fattura professionista', 1),
  ('PROVA', 302, 2, 2, ' ', 4001, 'D', 'Fattura professionista', 0);

-- STUDIO: a second, professional company (tb_azprofes 'S', cash basis) with its suspended revenue/cost accounts.
insert into tabanaz (codditt, tb_azragsoc, tb_azcodpcon, tb_azprofes, tb_azstato, tb_azcodrtac, tb_escomp, tb_escompp)
values ('STUDIO', 'Studio Bianchi Associati', 'PCON', 'S', 'ITA', 1, 2026, 2025);
insert into anaditac (codditt, ac_percint, ac_gesived, ac_flrifboi, ac_cespint, ac_flgiobol)
values ('STUDIO', 'N', 'N', 'N', 'N', 'S');
insert into anaditacs (codditt, acs_cespint, acs_tipoamcont) values ('STUDIO', 'N', 'F');
insert into tabesco (codditt, tb_codesco, tb_desesco, tb_dtineser, tb_dtfieser, tb_azcoprof)
values ('STUDIO', 2025, 'Esercizio 2025', '2025-01-01', '2025-12-31', 'C'),
       ('STUDIO', 2026, 'Esercizio 2026', '2026-01-01', '2026-12-31', 'C');
insert into tabcontr (codditt, tb_codcontr, tb_descontr, tb_conto) values ('STUDIO', 40, 'Ricavi sospesi', 4501);
-- Suspended revenue through its counter-account code 40, suspended costs by account.
insert into tabpecg (codditt, tb_codpecg, tb_contrricsosp, tb_concossosp) values ('STUDIO', 1, 40, 4502);
insert into tabmast (codditt, tb_codmast, tb_desmast, tb_tipomast) values
  ('STUDIO', 50, 'Costi', 'K'), ('STUDIO', 60, 'Ricavi', 'R'), ('STUDIO', 10, 'Attività', 'A');
insert into anagra (codditt, an_conto, an_descr1, an_tipo, an_totcron, an_mastro, an_sosppr) values
  ('STUDIO', 4501, 'Ricavi sospesi', 'S', 0, 60, 'N'),
  ('STUDIO', 4502, 'Costi sospesi', 'S', 0, 50, 'N'),
  ('STUDIO', 4503, 'Banca Intesa c/c', 'S', 16, 10, 'N'),
  ('STUDIO', 4504, 'Cassa', 'S', 16, 0, 'N'),
  ('STUDIO', 4505, 'Onorari', 'S', 0, 60, 'S'),
  ('STUDIO', 4506, 'IVA su vendite', 'S', 0, 0, 'N'),
  ('STUDIO', 14501, 'Verdi S.p.A.', 'C', 0, 0, 'N');
insert into tabrtac (codditt, tb_codrtac, tb_desrtac, tb_percomp, tb_perrite)
values ('STUDIO', 1, 'Soggetto a ritenuta 20%', 100, 20);
insert into tabciva (codditt, tb_codciva, tb_desciva, tb_aliq) values ('STUDIO', 60, 'IVA 22%', 22);
insert into tabatti (codditt, tb_codatti, tb_desatti) values ('STUDIO', 1, 'Attività professionale');
insert into tabduri (codditt, tb_tiporeg, tb_nreg, tb_anno, tb_desregi, tb_ucodatti)
values ('STUDIO', 'V', 1, 2026, 'Registro fatture emesse', 1);
insert into tabcauc (codditt, tb_codcauc, tb_descauc, tb_tipreg, tb_numregi, tb_contiva, tb_segnoiva, tb_tdociva) values
  ('STUDIO', 310, 'Parcella emessa', 'V', 1, 4506, 'A', '1'),
  ('STUDIO', 311, 'Incasso parcella', ' ', 0, 0, 'D', ' ');
insert into caucset (codditt, cs_codcauc, cs_riga, cs_order, cs_tcd, cs_cd, cs_darave, cs_descauc, cs_movcron) values
  ('STUDIO', 310, 1, 1, 'C', 0, 'D', 'Parcella emessa', '0'),
  ('STUDIO', 310, 2, 2, ' ', 4505, 'A', 'Parcella emessa', '0'),
  ('STUDIO', 311, 1, 1, ' ', 4503, 'D', 'Incasso parcella', '0'),
  ('STUDIO', 311, 2, 2, 'C', 0, 'A', 'Incasso parcella', '1');

-- == Fixed assets, used goods, analytic ==
-- Accounts: 5000 an asset account (an_tipacq 'S' makes its lines asset lines, pn_tipmovc = 1),
-- 5004 a cost under analytic accounting (an_flci) that needs the activity point (an_stseimp).
insert into anagra (codditt, an_conto, an_descr1, an_tipo, an_tipacq, an_flci, an_stseimp) values
  ('PROVA', 5000, 'Impianti e macchinari', 'S', 'S', ' ', 0),
  ('PROVA', 5001, 'Banca c/c cespiti', 'S', ' ', ' ', 0),
  ('PROVA', 5002, 'Ricavi vendite beni usati', 'S', ' ', ' ', 0),
  ('PROVA', 5003, 'Acquisti beni usati', 'S', ' ', ' ', 0),
  ('PROVA', 5004, 'Spese di manutenzione', 'S', ' ', 'S', 1),
  ('PROVA', 5005, 'Plusvalenze patrimoniali', 'S', ' ', ' ', 0);
insert into anagra (codditt, an_conto, an_descr1, an_tipo) values
  ('PROVA', 15000, 'Fornitore macchine S.p.A.', 'F'),
  ('PROVA', 15001, 'Cliente beni usati', 'C');
-- Causal 400: journal transfer (no VAT) for assets and analytic lines.
insert into tabcauc (codditt, tb_codcauc, tb_descauc, tb_tipmov) values ('PROVA', 400, 'Giroconto cespiti', 'G');
-- Asset-movement causals: A purchase, I increment, T total disposal, P partial disposal, M amortisation.
insert into tabcamc (codditt, tb_codcamc, tb_descamc, tb_tipomov) values
  ('PROVA', 1, 'Acquisto cespite', 'A'),
  ('PROVA', 2, 'Incremento', 'I'),
  ('PROVA', 3, 'Cessione totale', 'T'),
  ('PROVA', 4, 'Cessione parziale', 'P'),
  ('PROVA', 5, 'Ammortamento', 'M');
-- Assets: 2 is a secondary asset linked to the main asset 1.
insert into anacesp (codditt, ae_codcesp, ae_descr1, ae_alorig, ae_cespcoll) values
  ('PROVA', 1, 'Tornio CNC', 15, 0),
  ('PROVA', 2, 'Utensileria del tornio', 15, 1),
  ('PROVA', 3, 'Furgone', 20, 0);
-- Two earlier movements of asset 1 (purchase in 2025, increment in 2026).
insert into movcesp (codditt, me_codcesp, me_riga, me_codcamc, me_datreg, me_descr, me_datregpn, me_numregpn, me_rigaregpn,
                     me_quant, me_valore, me_civvalore) values
  ('PROVA', 1, 1, 1, '2025-03-10', 'Acquisto tornio', '2025-03-10', 9001, 1, 1, 20000, 20000),
  ('PROVA', 1, 2, 2, '2026-01-15', 'Revisione tornio', '2026-01-15', 9002, 1, 0, 1500, 1500);
-- Used goods: A analytic margin, F flat-rate margin; 3 is marked sold, 4 was bought and sold in 2025.
insert into tabusat (codditt, tb_codusat, tb_desusat, tb_tipo, tb_ceduto) values
  ('PROVA', 1, 'Orologio d''epoca', 'A', 'N'),
  ('PROVA', 2, 'Lotto di libri usati', 'F', 'N'),
  ('PROVA', 3, 'Quadro venduto', 'A', 'S'),
  ('PROVA', 4, 'Auto usata', 'A', 'N');
insert into movusat (codditt, mu_progr, mu_codusat, mu_tipmov, mu_segno, mu_datreg, mu_datregr, mu_numregr, mu_rigaregr,
                     mu_descr, mu_quant, mu_importo) values
  ('PROVA', 1, 4, 'A', 1, '2025-05-02', '2025-05-02', 9003, 1, 'Auto usata', 1, 8000),
  ('PROVA', 2, 4, 'V', 1, '2025-09-20', '2025-09-20', 9004, 1, 'Auto usata', 1, 9500);
insert into tabnuma (codditt, tb_numtipo, tb_numserie, tb_numanno, tb_numprog) values ('PROVA', 'MU', ' ', 0, 2);
-- Activity points (sector studies) of 2026; ANADITACE turns the check on for 2026.
insert into anaditasd (codditt, asd_escomp, asd_codstsa, asd_descr) values ('PROVA', 2026, 1, 'Punto vendita centro');
insert into anaditace (codditt, ae_escomp, ae_stutpass) values ('PROVA', 2026, 'S');
-- Margin-scheme sales: activity 7 (tb_beniusat 'A') on sales register V 7, VAT code 70, causal 410.
insert into anagra (codditt, an_conto, an_descr1, an_tipo) values ('PROVA', 5006, 'Erario c/IVA beni usati', 'S');
insert into tabciva (codditt, tb_codciva, tb_desciva, tb_aliq, tb_tipiva) values ('PROVA', 70, 'IVA 22% regime del margine', 22, 1);
insert into tabatti (codditt, tb_codatti, tb_desatti, tb_beniusat) values ('PROVA', 7, 'Commercio di beni usati', 'A');
insert into tabduri (codditt, tb_tiporeg, tb_nreg, tb_anno, tb_desregi, tb_ucodatti) values ('PROVA', 'V', 7, 2026, 'Registro vendite beni usati', 7);
insert into tabcauc (codditt, tb_codcauc, tb_descauc, tb_tipreg, tb_numregi, tb_contiva, tb_segnoiva, tb_tdociva) values
  ('PROVA', 410, 'Vendita beni usati', 'V', 7, 5006, 'A', '1');
insert into caucset (codditt, cs_codcauc, cs_riga, cs_order, cs_tcd, cs_cd, cs_darave, cs_descauc) values
  ('PROVA', 410, 1, 1, 'C', 0, 'D', 'Cliente'),
  ('PROVA', 410, 2, 2, 'S', 5002, 'A', 'Ricavi beni usati');
