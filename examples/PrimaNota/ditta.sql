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

-- == Currency ==

-- == Open items ==

-- == Withholding and professionals ==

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
  ('PROVA', 1, 1, 1, '2025-03-10', 'Acquisto tornio', '2025-03-10', 90, 1, 1, 20000, 20000),
  ('PROVA', 1, 2, 2, '2026-01-15', 'Revisione tornio', '2026-01-15', 91, 1, 0, 1500, 1500);
-- Used goods: A analytic margin, F flat-rate margin; 3 is marked sold, 4 was bought and sold in 2025.
insert into tabusat (codditt, tb_codusat, tb_desusat, tb_tipo, tb_ceduto) values
  ('PROVA', 1, 'Orologio d''epoca', 'A', 'N'),
  ('PROVA', 2, 'Lotto di libri usati', 'F', 'N'),
  ('PROVA', 3, 'Quadro venduto', 'A', 'S'),
  ('PROVA', 4, 'Auto usata', 'A', 'N');
insert into movusat (codditt, mu_progr, mu_codusat, mu_tipmov, mu_segno, mu_datreg, mu_datregr, mu_numregr, mu_rigaregr,
                     mu_descr, mu_quant, mu_importo) values
  ('PROVA', 1, 4, 'A', 1, '2025-05-02', '2025-05-02', 95, 1, 'Auto usata', 1, 8000),
  ('PROVA', 2, 4, 'V', 1, '2025-09-20', '2025-09-20', 96, 1, 'Auto usata', 1, 9500);
insert into tabnuma (codditt, tb_numtipo, tb_numserie, tb_numanno, tb_numprog) values ('PROVA', 'MU', ' ', 0, 2);
-- Activity points (sector studies) of 2026; ANADITACE turns the check on for 2026.
insert into anaditasd (codditt, asd_escomp, asd_codstsa, asd_descr) values ('PROVA', 2026, 1, 'Punto vendita centro');
insert into anaditace (codditt, ae_escomp, ae_stutpass) values ('PROVA', 2026, 'S');
