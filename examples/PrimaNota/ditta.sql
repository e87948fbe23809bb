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
