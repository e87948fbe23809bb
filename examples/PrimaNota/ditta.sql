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
  ('PROVA', 11001, 'Rossi S.p.A.', 'C', '01234567890', '01234567890', 'N', 'N'),
  ('PROVA', 11501, 'Bianchi S.r.l.', 'F', '09876543210', 'BNCMRA80A01H501U', 'N', 'N');

-- == Registrations ==
insert into tabcauc (codditt, tb_codcauc, tb_descauc) values
  ('PROVA', 1, 'Giroconto'),
  ('PROVA', 2, 'Versamento in banca');
insert into caucset (codditt, cs_codcauc, cs_riga, cs_order, cs_tcd, cs_cd, cs_darave, cs_descauc) values
  ('PROVA', 2, 1, 1, 'S', 1010, 'D', 'Versamento in banca'),
  ('PROVA', 2, 2, 2, 'S', 1000, 'A', 'Versamento in banca');
insert into prinot (codditt, pn_datreg, pn_numreg, pn_riga, pn_escomp, pn_causale, pn_descauc, pn_descr, pn_conto, pn_controp,
                    pn_darave, pn_dare, pn_avere, pn_importo, pn_csriga, pn_dtvaluta, pn_datini, pn_datfin) values
  ('PROVA', '2026-01-15', 1, 1, 2026, 2, 'Versamento in banca', 'Versamento contanti', 1010, 1000, 'D', 500, 0, 500, 1,
   '2026-01-15', '2026-01-15', '2026-01-15'),
  ('PROVA', '2026-01-15', 1, 2, 2026, 2, 'Versamento in banca', 'Versamento contanti', 1000, 1010, 'A', 0, 500, -500, 2,
   '2026-01-15', '2026-01-15', '2026-01-15');
insert into tabnuma (codditt, tb_numtipo, tb_numserie, tb_numanno, tb_numprog) values ('PROVA', 'PN', ' ', 2026, 1);

-- == VAT ==

-- == Currency ==

-- == Open items ==

-- == Withholding and professionals ==

-- == Fixed assets, used goods, analytic ==
