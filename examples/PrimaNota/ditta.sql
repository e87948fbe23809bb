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

-- == Registrations ==

-- == VAT ==
insert into anagra (codditt, an_conto, an_descr1, an_tipo) values
  ('PROVA', 2100, 'Erario c/IVA vendite', 'S'),
  ('PROVA', 2110, 'Erario c/IVA acquisti', 'S'),
  ('PROVA', 2120, 'Erario c/IVA vendite reverse charge', 'S'),
  ('PROVA', 2200, 'Ricavi di vendita', 'S'),
  ('PROVA', 2210, 'Acquisti di merci', 'S');
insert into anagra (codditt, an_conto, an_descr1, an_tipo, an_codese) values
  ('PROVA', 12001, 'Rossi S.p.A.', 'C', 22),
  ('PROVA', 12002, 'Bianchi Export S.r.l.', 'C', 8),
  ('PROVA', 12501, 'Verdi Forniture S.r.l.', 'F', 0);
insert into tabciva (codditt, tb_codciva, tb_desciva, tb_aliq, tb_inded, tb_tipiva, tb_revcharge) values
  ('PROVA', 8, 'Non imponibile art. 8 c. 2', 0, 0, 3, 'N'),
  ('PROVA', 10, 'IVA 10%', 10, 0, 1, 'N'),
  ('PROVA', 22, 'IVA 22%', 22, 0, 1, 'N'),
  ('PROVA', 40, 'IVA 22% indetraibile 40%', 22, 40, 1, 'N'),
  ('PROVA', 41, 'IVA 22% reverse charge', 22, 0, 1, 'S');
insert into tabatti (codditt, tb_codatti, tb_desatti) values ('PROVA', 1, 'Commercio all''ingrosso');
insert into tabduri (codditt, tb_tiporeg, tb_nreg, tb_anno, tb_desregi, tb_ucodatti) values
  ('PROVA', 'V', 1, 2026, 'Registro vendite', 1),
  ('PROVA', 'A', 1, 2026, 'Registro acquisti', 1),
  ('PROVA', 'V', 9, 2026, 'Registro vendite senza attività', 0);
insert into tabcauc (codditt, tb_codcauc, tb_descauc, tb_tipreg, tb_numregi, tb_contiva, tb_segnoiva,
                     tb_tipreg2, tb_numregi2, tb_contiva2, tb_segnoiva2, tb_obbndoc, tb_tdociva) values
  ('PROVA', 101, 'Fattura di vendita', 'V', 1, 2100, 'A', ' ', 0, 0, 'A', 'S', '1'),
  ('PROVA', 102, 'Fattura di acquisto', 'A', 1, 2110, 'D', ' ', 0, 0, 'A', 'S', '1'),
  ('PROVA', 103, 'Fattura di acquisto reverse charge', 'A', 1, 2110, 'D', 'V', 1, 2120, 'A', 'S', '1');
insert into caucset (codditt, cs_codcauc, cs_riga, cs_order, cs_tcd, cs_cd, cs_darave, cs_descauc) values
  ('PROVA', 101, 1, 1, 'C', 0, 'D', 'Cliente'),
  ('PROVA', 101, 2, 2, 'S', 2200, 'A', 'Ricavi'),
  ('PROVA', 102, 1, 1, 'F', 0, 'A', 'Fornitore'),
  ('PROVA', 102, 2, 2, 'S', 2210, 'D', 'Acquisti'),
  ('PROVA', 103, 1, 1, 'F', 0, 'A', 'Fornitore'),
  ('PROVA', 103, 2, 2, 'S', 2210, 'D', 'Acquisti');
insert into dichint (codditt, di_tipo, di_anno, di_numero, di_conto, di_datini, di_datfin, di_impmaxplaf) values
  ('PROVA', 'C', 2026, 1, 12002, '2026-01-01', '2026-12-31', 5000);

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

-- == Withholding and professionals ==

-- == Fixed assets, used goods, analytic ==
