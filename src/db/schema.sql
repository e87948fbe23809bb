-- SytaVan: PostgreSQL 15 schema for the journal-entry entity CLECGPRIN (tables, columns the code uses, keys, defaults).

-- Framework: database version checked by Init (SetDbVersionNeeded(21, 9)).
create table dbversion (
    dv_major integer not null default 0,
    dv_minor integer not null default 0
);
insert into dbversion (dv_major, dv_minor) values (21, 9);

-- Framework: settings read by GetSettingBus (codditt = '') and GetSettingBusDitt (company row first).
create table settings (
    codditt     varchar(12) not null default '',
    st_prog     varchar(30) not null default '',
    st_sezione  varchar(30) not null default '',
    st_sottosez varchar(30) not null default '',
    st_chiave   varchar(60) not null default '',
    st_valore   varchar(255) not null default '',
    primary key (codditt, st_prog, st_sezione, st_sottosez, st_chiave)
);

-- Users' causal blocks read by CLELBMENU.AccconfGetBlocchi/AccconfCheck.
create table accconf (
    codditt     varchar(12) not null,
    acc_utente  varchar(30) not null default '',
    acc_modulo  varchar(10) not null default '1',
    acc_codcauc integer not null default 0,
    acc_vis     varchar(1) not null default 'S',
    acc_ins     varchar(1) not null default 'S',
    acc_mod     varchar(1) not null default 'S',
    acc_canc    varchar(1) not null default 'S',
    primary key (codditt, acc_utente, acc_modulo, acc_codcauc)
);

-- Journal rows (prima nota): one row per line of a registration (codditt, pn_datreg, pn_numreg).
create table prinot (
    codditt        varchar(12) not null,
    pn_datreg      timestamp not null default '1900-01-01',
    pn_numreg      integer not null default 0,
    pn_riga        integer not null default 0,
    pn_integr      varchar(1) not null default 'N',
    pn_escomp      integer not null default 0,
    pn_causale     integer not null default 0,
    pn_descauc     varchar(60) not null default '',
    pn_descr       varchar(100) not null default ' ',
    pn_conto       integer not null default 0,
    pn_controp     integer not null default 0,
    pn_contodef    integer not null default 0,
    pn_contocf     integer not null default 0,
    pn_darave      varchar(1) not null default 'D',
    pn_dare        numeric(18,2) not null default 0,
    pn_avere       numeric(18,2) not null default 0,
    pn_importo     numeric(18,2) not null default 0,
    pn_dareval     numeric(18,2) not null default 0,
    pn_avereval    numeric(18,2) not null default 0,
    pn_impval      numeric(18,2) not null default 0,
    pn_imponib     numeric(18,2) not null default 0,
    pn_imponibval  numeric(18,2) not null default 0,
    pn_codvalu     integer not null default 0,
    pn_cambio      numeric(18,6) not null default 0,
    pn_datdoc      timestamp,
    pn_numdoc      integer not null default 0,
    pn_alfdoc      varchar(10) not null default ' ',
    pn_annpar      integer not null default 0,
    pn_alfpar      varchar(10) not null default ' ',
    pn_numpar      integer not null default 0,
    pn_partite     varchar(1) not null default 'N',
    pn_scadenz     varchar(1) not null default 'N',
    pn_dtvaluta    timestamp not null default '1900-01-01',
    pn_datini      timestamp not null default '1900-01-01',
    pn_datfin      timestamp not null default '1900-01-01',
    pn_spunta      varchar(1) not null default 'N',
    pn_chiusecb    varchar(1) not null default 'N',
    pn_csriga      integer not null default 0,
    pn_movincp     varchar(1) not null default '0',
    pn_movcron     varchar(1) not null default '0',
    pn_tipmovr     integer not null default 0,
    pn_tipmovc     integer not null default 0,
    pn_codstsa     integer not null default 0,
    pn_codccos     integer not null default 0,
    pn_ultdesc     varchar(1) not null default ' ',
    pn_fllg        varchar(1) not null default ' ',
    pn_flri        varchar(1) not null default ' ',
    pn_flst        varchar(1) not null default ' ',
    pn_tregiva     varchar(1) not null default ' ',
    pn_nregiva     integer not null default 0,
    pn_codiva      integer not null default 0,
    pn_aliqiva     numeric(18,6) not null default 0,
    pn_indetr      numeric(18,6) not null default 0,
    pn_tipacq      varchar(1) not null default ' ',
    pn_rigaiva     integer not null default 0,
    pn_alfpro      varchar(10) not null default ' ',
    pn_numpro      integer not null default 0,
    pn_dtcomiva    timestamp not null default '1900-01-01',
    pn_dtcomplaf   timestamp not null default '1900-01-01',
    pn_flcee       varchar(1) not null default 'M',
    pn_flrsm1      varchar(1) not null default 'O',
    pn_flrsm2      varchar(1) not null default 'N',
    pn_rivend      varchar(1) not null default 'N',
    pn_mista       varchar(1) not null default 'N',
    pn_codforf     integer not null default 0,
    pn_codagr      integer not null default 0,
    pn_topagr      integer not null default 0,
    pn_ieddatregr  timestamp,
    pn_iednumregr  integer not null default 0,
    pn_iedrigaregr integer not null default 0,
    pn_dianno      integer not null default 0,
    pn_dinumero    integer not null default 0,
    pn_tmtipork    varchar(1) not null default ' ',
    pn_tmanno      integer not null default 0,
    pn_tmserie     varchar(10) not null default ' ',
    pn_tmnumdoc    integer not null default 0,
    pn_tmtipreg    varchar(1) not null default ' ',
    pn_ultagg      timestamp not null default '1900-01-01',
    pn_opnome      varchar(30) not null default '',
    primary key (codditt, pn_datreg, pn_numreg, pn_riga)
);

-- VAT rows of a registration (castelletto IVA); mi_riga numbers the VAT rows of one registration.
create table moviva (
    codditt       varchar(12) not null,
    mi_datreg     timestamp not null default '1900-01-01',
    mi_numreg     integer not null default 0,
    mi_riga       integer not null default 0,
    mi_integr     varchar(1) not null default 'N',
    mi_conto      integer not null default 0,
    mi_contocf    integer not null default 0,
    mi_controp    integer not null default 0,
    mi_darave     varchar(1) not null default ' ',
    mi_codiva     integer not null default 0,
    mi_aliqiva    numeric(18,6) not null default 0,
    mi_indetr     numeric(18,6) not null default 0,
    mi_imponib    numeric(18,2) not null default 0,
    mi_importo    numeric(18,2) not null default 0,
    mi_imponibval numeric(18,2) not null default 0,
    mi_impval     numeric(18,2) not null default 0,
    mi_tipacq     varchar(1) not null default 'N',
    mi_tregiva    varchar(1) not null default ' ',
    mi_nregiva    integer not null default 0,
    mi_alfpro     varchar(10) not null default ' ',
    mi_numpro     integer not null default 0,
    mi_prodef     varchar(1) not null default 'P',
    mi_datreg3    timestamp not null default '1900-01-01',
    mi_dtcomiva   timestamp not null default '1900-01-01',
    mi_dtcomplaf  timestamp not null default '1900-01-01',
    mi_datdoc     timestamp not null default '1900-01-01',
    mi_numdoc     integer not null default 0,
    mi_alfdoc     varchar(10) not null default ' ',
    mi_alfdoc3    varchar(10) not null default ' ',
    mi_flcee      varchar(1) not null default ' ',
    mi_flrsm1     varchar(1) not null default ' ',
    mi_flrsm2     varchar(1) not null default ' ',
    mi_rivend     varchar(1) not null default 'N',
    mi_mista      varchar(1) not null default 'N',
    mi_nospes     varchar(1) not null default 'N',
    mi_codforf    integer not null default 0,
    mi_codagr     integer not null default 0,
    mi_topagr     integer not null default 0,
    primary key (codditt, mi_datreg, mi_numreg, mi_riga)
);

-- Open items (scadenze): instalments of a partita (account + year + series + number).
create table scaden (
    codditt       varchar(12) not null,
    sc_conto      integer not null default 0,
    sc_annpar     integer not null default 0,
    sc_alfpar     varchar(10) not null default ' ',
    sc_numpar     integer not null default 0,
    sc_numrata    integer not null default 0,
    sc_integr     varchar(1) not null default 'N',
    sc_datreg     timestamp not null default '1900-01-01',
    sc_numreg     integer not null default 0,
    sc_datsca     timestamp not null default '1900-01-01',
    sc_causale    integer not null default 0,
    sc_descr      varchar(100),
    sc_darave     varchar(1) not null default 'D',
    sc_importo    numeric(18,2) not null default 0,
    sc_importoda  numeric(18,2) not null default 0,
    sc_impval     numeric(18,2) not null default 0,
    sc_impvalda   numeric(18,2) not null default 0,
    sc_impfat     numeric(18,2) not null default 0,
    sc_codvalu    integer not null default 0,
    sc_cambio     numeric(18,6) not null default 0,
    sc_datdoc     timestamp not null default '1900-01-01',
    sc_alfdoc     varchar(10) not null default ' ',
    sc_numdoc     integer not null default 0,
    sc_numprot    integer not null default 0,
    sc_alfpro     varchar(10) not null default ' ',
    sc_codpaga    integer not null default 0,
    sc_tippaga    integer not null default 0,
    sc_codstpg    integer not null default 0,
    sc_codbanc    integer not null default 0,
    sc_abi        integer not null default 0,
    sc_cab        integer not null default 0,
    sc_numcc      varchar(30) not null default ' ',
    sc_banc1      varchar(60) not null default ' ',
    sc_banc2      varchar(60) not null default ' ',
    sc_codcage    integer not null default 0,
    sc_controp    integer not null default 0,
    sc_coddest    integer not null default 0,
    sc_commeca    integer not null default 0,
    sc_subcommeca varchar(30) not null default ' ',
    sc_insolu     varchar(1) not null default 'N',
    sc_sollec     integer not null default 0,
    sc_salcon     varchar(1) not null default ' ',
    sc_flsta      varchar(1) not null default 'N',
    sc_fldis      varchar(1) not null default 'N',
    sc_flsaldato  varchar(1) not null default 'N',
    sc_dtsaldato  timestamp,
    sc_rgsaldato  integer not null default 0,
    sc_codincdiff integer not null default 0,
    sc_dtdist     timestamp,
    sc_opdist     varchar(30),
    sc_anndist    integer not null default 0,
    sc_numdist    integer not null default 0,
    sc_anneff     integer not null default 0,
    sc_numeff     integer not null default 0,
    sc_bolli      numeric(18,2) not null default 0,
    sc_speins     numeric(18,2) not null default 0,
    sc_cauval     integer,
    sc_dtprevip   timestamp not null default '1900-01-01',
    sc_tipcvs     varchar(1) not null default ' ',
    primary key (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata)
);

-- Entries of the Ri.Ba. bank lists (distinte effetti), written by the program that issues the lists:
-- list ed_anndist/ed_numdist holds instalment ed_numrata of the customer's partita ed_conto/ed_annpar/
-- ed_alfpar/ed_numpar for ed_importo, the amount as it stood on the list.
create table effdist (
    codditt     varchar(12) not null,
    ed_anndist  integer not null default 0,
    ed_numdist  integer not null default 0,
    ed_conto    integer not null default 0,
    ed_annpar   integer not null default 0,
    ed_alfpar   varchar(10) not null default ' ',
    ed_numpar   integer not null default 0,
    ed_numrata  integer not null default 0,
    ed_importo  numeric(18,2) not null default 0,
    primary key (codditt, ed_anndist, ed_numdist, ed_conto, ed_annpar, ed_alfpar, ed_numpar, ed_numrata)
);

-- Causal template rows (contropartite proposte dalla causale), one row per cs_riga of a causal.
create table caucset (
    codditt      varchar(12) not null,
    cs_codcauc   integer not null default 0,
    cs_riga      integer not null default 0,
    cs_order     integer not null default 0,
    cs_tcd       varchar(1) not null default ' ',
    cs_cd        integer not null default 0,
    cs_ccd       integer not null default 0,
    cs_mastrod   integer not null default 0,
    cs_darave    varchar(1) not null default ' ',
    cs_propobb   varchar(1) not null default 'P',
    cs_descauc   varchar(60) not null default '',
    cs_desriga   varchar(60) not null default ' ',
    cs_helpriga  varchar(100) not null default ' ',
    cs_autconto  integer not null default 0,
    cs_autcontr  integer not null default 0,
    cs_autdescau integer not null default 0,
    cs_autimp    integer not null default 0,
    cs_autimpss  varchar(1) not null default 'N',
    cs_impnonm   varchar(1) not null default 'N',
    cs_incrtot1  integer not null default 0,
    cs_incrtot2  integer not null default 0,
    cs_tipoop    integer not null default 0,
    cs_movincp   varchar(1) not null default '0',
    cs_movcron   varchar(1) not null default '0',
    cs_tipmovr   integer not null default 0,
    cs_codcacad  integer not null default 0,
    cs_codcacaa  integer not null default 0,
    primary key (codditt, cs_codcauc, cs_riga)
);

-- Fixed-asset movements (movimenti cespiti), linked to a journal line by me_datregpn/me_numregpn/me_rigaregpn.
create table movcesp (
    codditt         varchar(12) not null,
    me_codcesp      integer not null default 0,
    me_riga         integer not null default 0,
    me_codcamc      integer not null default 0,
    me_datreg       timestamp not null default '1900-01-01',
    me_tipmovfc     varchar(1) not null default 'E',
    me_pnint        varchar(1) not null default 'N',
    me_conto        integer not null default 0,
    me_descr        varchar(40) not null default ' ',
    me_datdoc       timestamp not null default '1900-01-01',
    me_anndoc       integer not null default 0,
    me_alfdoc       varchar(10) not null default ' ',
    me_numdoc       integer not null default 0,
    me_alfprot      varchar(10) not null default ' ',
    me_numpro       integer not null default 0,
    me_datregpn     timestamp not null default '1900-01-01',
    me_numregpn     integer not null default 0,
    me_rigaregpn    integer not null default 0,
    me_quant        numeric(18,6) not null default 0,
    me_aliqnorm     numeric(18,6) not null default 0,
    me_ridinfmin    varchar(1) not null default 'N',
    me_valore       numeric(18,2) not null default 0,
    me_civvalore    numeric(18,2) not null default 0,
    me_valvend      numeric(18,2) not null default 0,
    me_civvalvend   numeric(18,2) not null default 0,
    me_valcesced    numeric(18,2) not null default 0,
    me_civvalcesced numeric(18,2) not null default 0,
    me_foamm        numeric(18,2) not null default 0,
    me_civfoamm     numeric(18,2) not null default 0,
    me_foamant      numeric(18,2) not null default 0,
    me_civfoamant   numeric(18,2) not null default 0,
    me_foamac       numeric(18,2) not null default 0,
    me_civfoamac    numeric(18,2) not null default 0,
    me_plusval      numeric(18,2) not null default 0,
    me_civplusval   numeric(18,2) not null default 0,
    me_minusval     numeric(18,2) not null default 0,
    me_civminusval  numeric(18,2) not null default 0,
    primary key (codditt, me_codcesp, me_riga)
);

-- Withholding-tax notes (ritenute d'acconto), one per progressive rt_progr (numbering kind 'RT').
create table ritenut (
    codditt         varchar(12) not null,
    rt_progr        integer not null default 0,
    rt_datreg       timestamp not null default '1900-01-01',
    rt_numreg       integer not null default 0,
    rt_rigareg      integer not null default 0,
    rt_conto        integer not null default 0,
    rt_annpar       integer not null default 0,
    rt_alfpar       varchar(10) not null default ' ',
    rt_numpar       integer not null default 0,
    rt_datdoc       timestamp not null default '1900-01-01',
    rt_alfdoc       varchar(10) not null default ' ',
    rt_numdoc       integer not null default 0,
    rt_flcont       varchar(1) not null default 'S',
    rt_ricfatt      varchar(1) not null default 'N',
    rt_codtpco      integer not null default 0,
    rt_7tipo        integer not null default 0,
    rt_7annoc       integer not null default 0,
    rt_7cdtri       varchar(10) not null default '',
    rt_7seqfil      integer not null default 0,
    rt_7totfat      numeric(18,2) not null default 0,
    rt_totdoc       numeric(18,2) not null default 0,
    rt_iva          numeric(18,2) not null default 0,
    rt_compens      numeric(18,2) not null default 0,
    rt_nonsogg      numeric(18,2) not null default 0,
    rt_nonsoggiva   numeric(18,2) not null default 0,
    rt_ritenut      numeric(18,2) not null default 0,
    rt_altriprev    numeric(18,2) not null default 0,
    rt_percomp      numeric(18,6) not null default 0,
    rt_perrite      numeric(18,6) not null default 0,
    rt_7alicom      numeric(18,6) not null default 0,
    rt_7alipre      numeric(18,6) not null default 0,
    rt_prpercomp    numeric(18,6) not null default 0,
    rt_prperritedit numeric(18,6) not null default 0,
    rt_prperriteper numeric(18,6) not null default 0,
    rt_prritenutdit numeric(18,2) not null default 0,
    rt_prritenutper numeric(18,2) not null default 0,
    rt_7noncon      numeric(18,2) not null default 0,
    rt_7quopro      numeric(18,2) not null default 0,
    rt_7ritsos      numeric(18,2) not null default 0,
    rt_7impenp      numeric(18,2) not null default 0,
    rt_7altsom      numeric(18,2) not null default 0,
    rt_7regtra      numeric(18,2) not null default 0,
    rt_7regsos      numeric(18,2) not null default 0,
    rt_7impopr      numeric(18,2) not null default 0,
    rt_7ritpre      numeric(18,2) not null default 0,
    rt_7imppre      numeric(18,2) not null default 0,
    primary key (codditt, rt_progr)
);

-- Withholding payments (pagamenti compensi): instalments rtp_numrata of note rtp_progr paid by a journal line.
create table pagcomp (
    codditt         varchar(12) not null,
    rtp_datreg      timestamp not null default '1900-01-01',
    rtp_numreg      integer not null default 0,
    rtp_rigareg     integer not null default 0,
    rtp_progr       integer not null default 0,
    rtp_numrata     integer not null default 0,
    rtp_conto       integer not null default 0,
    rtp_datpag      timestamp not null default '1900-01-01',
    rtp_datscad     timestamp not null default '1900-01-01',
    rtp_prdatscad   timestamp not null default '1900-01-01',
    rtp_tipomov     varchar(1) not null default 'P',
    rtp_flcont      varchar(1) not null default 'S',
    rtp_imppag      numeric(18,2) not null default 0,
    rtp_impritenut  numeric(18,2) not null default 0,
    rtp_prritendit  numeric(18,2) not null default 0,
    rtp_prritenper  numeric(18,2) not null default 0,
    rtp_iva         numeric(18,2) not null default 0,
    rtp_nonsogg     numeric(18,2) not null default 0,
    rtp_nonsoggiva  numeric(18,2) not null default 0,
    rtp_compens     numeric(18,2) not null default 0,
    rtp_altriprev   numeric(18,2) not null default 0,
    rtp_percomp     numeric(18,6) not null default 0,
    rtp_perrite     numeric(18,6) not null default 0,
    rtp_prpercomp   numeric(18,6) not null default 0,
    rtp_prperritedit numeric(18,6) not null default 0,
    rtp_prperriteper numeric(18,6) not null default 0,
    rtp_7tipo       integer not null default 0,
    rtp_7seqfil     integer not null default 0,
    rtp_7annoc      integer not null default 0,
    rtp_7annop      integer not null default 0,
    rtp_7cdcau      integer not null default 0,
    rtp_7cdtri      varchar(10) not null default '',
    rtp_7alicom     numeric(18,6) not null default 0,
    rtp_7alipre     numeric(18,6) not null default 0,
    rtp_7totfat     numeric(18,2) not null default 0,
    rtp_7noncon     numeric(18,2) not null default 0,
    rtp_7quopro     numeric(18,2) not null default 0,
    rtp_7ritsos     numeric(18,2) not null default 0,
    rtp_7impenp     numeric(18,2) not null default 0,
    rtp_7altsom     numeric(18,2) not null default 0,
    rtp_7regtra     numeric(18,2) not null default 0,
    rtp_7regsos     numeric(18,2) not null default 0,
    rtp_7impopr     numeric(18,2) not null default 0,
    rtp_7ritpre     numeric(18,2) not null default 0,
    rtp_7imppre     numeric(18,2) not null default 0,
    rtp_7impage     numeric(18,2) not null default 0,
    rtp_7prost      integer not null default 0,
    rtp_7procb      integer not null default 0,
    rtp_7indep      varchar(1) not null default 'N',
    rtp_7verra      varchar(1) not null default 'A',
    rtp_7codage     integer not null default 0,
    rtp_7cdstra     integer not null default 0,
    rtp_7contra     varchar(1) not null default 'N',
    rtp_7cdstpr     integer not null default 0,
    rtp_7contpr     varchar(1) not null default 'N',
    primary key (codditt, rtp_datreg, rtp_numreg, rtp_rigareg, rtp_progr, rtp_numrata)
);

-- Professionals' invoices (prfatt, rx_): one row per invoice registration line (rx_rigareg 1).
create table prfatt (
    codditt     varchar(12) not null,
    rx_datreg   timestamp not null default '1900-01-01',
    rx_numreg   integer not null default 0,
    rx_rigareg  integer not null default 0,
    rx_tipork   varchar(1) not null default ' ',
    rx_conto    integer not null default 0,
    rx_datdoc   timestamp not null default '1900-01-01',
    rx_alfdoc   varchar(10) not null default ' ',
    rx_numdoc   integer not null default 0,
    rx_7annoc   integer not null default 0,
    rx_codrtac  integer not null default 0,
    rx_totdoc   numeric(18,2) not null default 0,
    rx_iva      numeric(18,2) not null default 0,
    rx_nonsogg  numeric(18,2) not null default 0,
    rx_compens  numeric(18,2) not null default 0,
    rx_ritenut  numeric(18,2) not null default 0,
    rx_netto    numeric(18,2) not null default 0,
    rx_nettoinc numeric(18,2) not null default 0,
    rx_percomp  numeric(18,6) not null default 0,
    rx_perrite  numeric(18,6) not null default 0,
    rx_flchiu   varchar(1) not null default 'N',
    rx_flsta    varchar(1) not null default 'N',
    primary key (codditt, rx_datreg, rx_numreg, rx_rigareg)
);

-- Professionals' receipts/payments (princpag, rxp_): a journal line paying/collecting an invoice of prfatt.
create table princpag (
    codditt       varchar(12) not null,
    rxp_datreg    timestamp not null default '1900-01-01',
    rxp_numreg    integer not null default 0,
    rxp_rigareg   integer not null default 0,
    rxp_datregr   timestamp not null default '1900-01-01',
    rxp_numregr   integer not null default 0,
    rxp_rigaregr  integer not null default 0,
    rxp_progrreg  integer not null default 0,
    rxp_dtincp    timestamp not null default '1900-01-01',
    rxp_tipork    varchar(1) not null default ' ',
    rxp_conto     integer not null default 0,
    rxp_datdoc    timestamp not null default '1900-01-01',
    rxp_alfdoc    varchar(10) not null default ' ',
    rxp_numdoc    integer not null default 0,
    rxp_7annoc    integer not null default 0,
    rxp_totincpag numeric(18,2) not null default 0,
    rxp_impdoc    numeric(18,2) not null default 0,
    rxp_compens   numeric(18,2) not null default 0,
    rxp_nonsogg   numeric(18,2) not null default 0,
    rxp_iva       numeric(18,2) not null default 0,
    rxp_ritenut   numeric(18,2) not null default 0,
    rxp_impcterzi numeric(18,2) not null default 0,
    rxp_impcasban numeric(18,2) not null default 0,
    rxp_percomp   numeric(18,6) not null default 0,
    rxp_perrite   numeric(18,6) not null default 0,
    rxp_concasban integer not null default 0,
    rxp_desconcb  varchar(30) not null default ' ',
    primary key (codditt, rxp_datreg, rxp_numreg, rxp_rigareg, rxp_datregr, rxp_numregr, rxp_rigaregr)
);

-- Analytic (cost-centre) split of journal lines (pa_riga = pn_riga, pa_rigaa = sub-line).
create table priana (
    codditt    varchar(12) not null,
    pa_datreg  timestamp not null default '1900-01-01',
    pa_numreg  integer not null default 0,
    pa_riga    integer not null default 0,
    pa_rigaa   integer not null default 0,
    pa_integr  varchar(1) not null default 'N',
    pa_escomp  integer not null default 0,
    pa_contocg integer not null default 0,
    pa_darave  varchar(1) not null default 'D',
    pa_importo numeric(18,2) not null default 0,
    pa_datdoc  timestamp,
    pa_numdoc  integer not null default 0,
    pa_alfdoc  varchar(10) not null default ' ',
    primary key (codditt, pa_datreg, pa_numreg, pa_riga, pa_rigaa)
);

-- Analytic accounting 2 (accruals/competence split): pa2_riga = pn_riga, pa2_rigarg 1/2 side, pa2_rigaa sub-line.
create table priana2 (
    codditt     varchar(12) not null,
    pa2_datreg  timestamp not null default '1900-01-01',
    pa2_numreg  integer not null default 0,
    pa2_riga    integer not null default 0,
    pa2_rigarg  integer not null default 0,
    pa2_rigaa   integer not null default 0,
    pa2_integr  varchar(1) not null default 'N',
    pa2_contocg integer not null default 0,
    pa2_darave  varchar(1) not null default 'D',
    pa2_importo numeric(18,2) not null default 0,
    pa2_datdoc  timestamp,
    pa2_numdoc  integer not null default 0,
    pa2_alfdoc  varchar(10) not null default ' ',
    pa2_origine varchar(1) not null default 'C',
    pa2_datini  timestamp not null default '1900-01-01',
    pa2_datfin  timestamp not null default '1900-01-01',
    pa2_ultagg  timestamp not null default '1900-01-01',
    pa2_opnome  varchar(30) not null default '',
    primary key (codditt, pa2_datreg, pa2_numreg, pa2_riga, pa2_rigarg, pa2_rigaa)
);

-- Used-goods (margin scheme) movements, one per mu_progr (numbering kind 'MU'); mu_rigaregr = mi_riga.
create table movusat (
    codditt     varchar(12) not null,
    mu_progr    integer not null default 0,
    mu_codusat  integer not null default 0,
    mu_tipmov   varchar(1) not null default ' ',
    mu_segno    integer not null default 1,
    mu_datreg   timestamp not null default '1900-01-01',
    mu_datdoc   timestamp not null default '1900-01-01',
    mu_datregr  timestamp not null default '1900-01-01',
    mu_numregr  integer not null default 0,
    mu_rigaregr integer not null default 0,
    mu_codiva   integer not null default 0,
    mu_descr    varchar(60) not null default ' ',
    mu_quant    numeric(18,6) not null default 0,
    mu_importo  numeric(18,2) not null default 0,
    primary key (codditt, mu_progr)
);

-- Accounts, customers and suppliers (anagrafica conti / clienti / fornitori).
create table anagra (
    codditt      varchar(12) not null,
    an_conto     integer not null default 0,
    an_descr1    varchar(60) not null default '',
    an_descr2    varchar(60) not null default '',
    an_tipo      varchar(1) not null default 'S',
    an_mastro    integer not null default 0,
    an_indir     varchar(60) not null default '',
    an_cap       varchar(10) not null default '',
    an_citta     varchar(60) not null default '',
    an_prov      varchar(5) not null default '',
    an_pariva    varchar(20) not null default '',
    an_codfis    varchar(20) not null default '',
    an_note2     varchar(255) not null default '',
    an_codpag    integer not null default 0,
    an_codbanc   integer not null default 0,
    an_controp   integer not null default 0,
    an_contrsemp varchar(1) not null default '0',
    an_valuta    integer not null default 0,
    an_blocco    varchar(1) not null default 'N',
    an_tipacq    varchar(1) not null default ' ',
    an_partite   varchar(1) not null default 'N',
    an_scaden    varchar(1) not null default 'N',
    an_flci      varchar(1) not null default ' ',
    an_accperi   varchar(1) not null default 'N',
    an_cksegno   varchar(1) not null default '0',
    an_tpsogiva  varchar(1) not null default ' ',
    an_sosppr    varchar(1) not null default 'N',
    an_datini    timestamp not null default '1900-01-01',
    an_datfin    timestamp not null default '1900-01-01',
    an_codese    integer not null default 0,
    an_scaddic   timestamp not null default '1900-01-01',
    an_agente    integer not null default 0,
    an_stseimp   integer not null default 0,
    an_codrtac   integer not null default 0,
    an_totcron   integer not null default 0,
    an_codnost   varchar(30) not null default '',
    primary key (codditt, an_conto)
);

-- Ledger groups (mastri) of the accounts, with their type (K costs, R revenues, A assets, Q liabilities, O memorandum …).
create table tabmast (
    codditt     varchar(12) not null,
    tb_codmast  integer not null default 0,
    tb_desmast  varchar(60) not null default '',
    tb_tipomast varchar(1) not null default ' ',
    primary key (codditt, tb_codmast)
);

-- Counter-account codes (contropartite): a causal/settings code resolved to the company's account.
create table tabcontr (
    codditt     varchar(12) not null,
    tb_codcontr integer not null default 0,
    tb_descontr varchar(60) not null default '',
    tb_conto    integer not null default 0,
    primary key (codditt, tb_codcontr)
);

-- Accounting causals (TABCAUC).
create table tabcauc (
    codditt       varchar(12) not null,
    tb_codcauc    integer not null default 0,
    tb_descauc    varchar(60) not null default '',
    tb_tipmov     varchar(1) not null default ' ',
    tb_tipreg     varchar(1) not null default ' ',
    tb_numregi    integer not null default 0,
    tb_tipreg2    varchar(1) not null default ' ',
    tb_numregi2   integer not null default 0,
    tb_contiva    integer not null default 0,
    tb_ccontriva  integer not null default 0,
    tb_segnoiva   varchar(1) not null default 'D',
    tb_contiva2   integer not null default 0,
    tb_ccontriva2 integer not null default 0,
    tb_segnoiva2  varchar(1) not null default 'A',
    tb_obbddoc    varchar(1) not null default 'N',
    tb_obbndoc    varchar(1) not null default 'N',
    tb_obbnpro    varchar(1) not null default 'N',
    tb_gestdtciva varchar(1) not null default 'N',
    tb_tdociva    varchar(1) not null default ' ',
    tb_seqobb     varchar(1) not null default 'N',
    tb_flacconto  varchar(1) not null default 'N',
    tb_pnint      varchar(1) not null default ' ',
    tb_tipcont    varchar(1) not null default ' ',
    tb_tipuso     varchar(1) not null default '1',
    tb_codpcon    varchar(10) not null default '',
    tb_codcause   integer not null default 0,
    tb_codcaupor  integer not null default 0,
    tb_codcaupse  integer not null default 0,
    primary key (codditt, tb_codcauc)
);

-- VAT codes (TABCIVA; lookup kinds CIVA and TABCIVA).
create table tabciva (
    codditt      varchar(12) not null,
    tb_codciva   integer not null default 0,
    tb_desciva   varchar(60) not null default '',
    tb_aliq      numeric(18,6) not null default 0,
    tb_inded     numeric(18,6) not null default 0,
    tb_tipiva    integer not null default 0,
    tb_tipacq    varchar(1) not null default ' ',
    tb_revcharge varchar(1) not null default 'N',
    tb_rilanacq  varchar(1) not null default ' ',
    primary key (codditt, tb_codciva)
);

-- Fiscal years (TABESCO).
create table tabesco (
    codditt      varchar(12) not null,
    tb_codesco   integer not null default 0,
    tb_desesco   varchar(60) not null default '',
    tb_dtineser  timestamp not null default '1900-01-01',
    tb_dtfieser  timestamp not null default '1900-01-01',
    tb_aztipcont varchar(1) not null default 'O',
    tb_azcoprof  varchar(1) not null default ' ',
    tb_forfflge  varchar(1) not null default 'N',
    tb_gestcadp  varchar(1) not null default 'S',
    primary key (codditt, tb_codesco)
);

-- General-ledger settings, one row (tb_codpecg = 1) per company (TABPECG).
create table tabpecg (
    codditt          varchar(12) not null,
    tb_codpecg       integer not null default 1,
    tb_contivasplit  integer not null default 0,
    tb_contrivasplit integer not null default 0,
    tb_conclabpd     integer not null default 0,
    tb_conclrb       integer not null default 0,
    tb_contrricsosp  integer not null default 0,
    tb_conricsosp    integer not null default 0,
    tb_contrcossosp  integer not null default 0,
    tb_concossosp    integer not null default 0,
    tb_conabpd       integer not null default 0,
    tb_contrabat     integer not null default 0,
    tb_conabat       integer not null default 0,
    tb_contrabpa     integer not null default 0,
    tb_conabpa       integer not null default 0,
    tb_contrdcat     integer not null default 0,
    tb_condcat       integer not null default 0,
    tb_contrdcpa     integer not null default 0,
    tb_condcpa       integer not null default 0,
    tb_cauemef       integer not null default 0,
    primary key (codditt, tb_codpecg)
);

-- Fixed-asset settings, one row (tb_codpece = 1) per company (TABPECE).
create table tabpece (
    codditt      varchar(12) not null,
    tb_codpece   integer not null default 1,
    tb_rilevplus varchar(1) not null default 'V',
    primary key (codditt, tb_codpece)
);

-- Company registry (TABANAZ), one row per company; also the printed-journal and closing dates.
create table tabanaz (
    codditt        varchar(12) not null,
    tb_azragsoc    varchar(100) not null default '',
    tb_azcodpcon   varchar(10) not null default '',
    tb_azprofes    varchar(1) not null default 'N',
    tb_azstato     varchar(3) not null default '',
    tb_azdoppes    varchar(1) not null default 'N',
    tb_azcodrtac   integer not null default 0,
    tb_escomp      integer not null default 0,
    tb_escompp     integer not null default 0,
    tb_dtullg      timestamp not null default '1900-01-01',
    tb_rgullg      integer not null default 0,
    tb_dtullgp     timestamp not null default '1900-01-01',
    tb_rgullgp     integer not null default 0,
    tb_dtulaca     timestamp not null default '1900-01-01',
    tb_dtulliq     timestamp not null default '1900-01-01',
    tb_dtulliqtri  timestamp not null default '1900-01-01',
    tb_dtulliqf24  timestamp not null default '1900-01-01',
    tb_dtulcalamm  timestamp not null default '1900-01-01',
    tb_dtulcontce  timestamp not null default '1900-01-01',
    tb_dtulregce   timestamp not null default '1900-01-01',
    primary key (codditt)
);

-- Currencies (TABVALU), the same for every company.
create table tabvalu (
    tb_codvalu integer not null default 0,
    tb_desvalu varchar(60) not null default '',
    tb_ndec    integer not null default 2,
    tb_divmol  varchar(1) not null default 'M',
    primary key (tb_codvalu)
);

-- Exchange rates per currency and date (CercaCambioDiOggi/AggiornaCambio), the same for every company.
create table cambi (
    cb_codvalu integer not null default 0,
    cb_datcamb timestamp not null default '1900-01-01',
    cb_cambio  numeric(18,6) not null default 0,
    primary key (cb_codvalu, cb_datcamb)
);

-- Fixed-asset movement causals (TABCAMC).
create table tabcamc (
    codditt    varchar(12) not null,
    tb_codcamc integer not null default 0,
    tb_descamc varchar(60) not null default '',
    tb_tipomov varchar(1) not null default ' ',
    primary key (codditt, tb_codcamc)
);

-- Used goods for the margin scheme (TABUSAT).
create table tabusat (
    codditt    varchar(12) not null,
    tb_codusat integer not null default 0,
    tb_desusat varchar(60) not null default '',
    tb_tipo    varchar(1) not null default ' ',
    tb_ceduto  varchar(1) not null default 'N',
    primary key (codditt, tb_codusat)
);

-- Professionals' withholding subjection types (TABRTAC).
create table tabrtac (
    codditt    varchar(12) not null,
    tb_codrtac integer not null default 0,
    tb_desrtac varchar(60) not null default '',
    tb_percomp numeric(18,6) not null default 0,
    tb_perrite numeric(18,6) not null default 0,
    primary key (codditt, tb_codrtac)
);

-- Tax (tributo) codes of withholdings (TABTRIB, string key).
create table tabtrib (
    codditt    varchar(12) not null,
    tb_codtrib varchar(10) not null default '',
    tb_destrib varchar(100) not null default '',
    primary key (codditt, tb_codtrib)
);

-- Compensation causals of withholdings by year (TABCAUS, p1 = year).
create table tabcaus (
    codditt    varchar(12) not null,
    tb_codcaus integer not null default 0,
    tb_anno    integer not null default 0,
    tb_descaus varchar(100) not null default '',
    tb_codtri  varchar(10) not null default '',
    primary key (codditt, tb_codcaus, tb_anno)
);

-- Payment terms (TABPAGA).
create table tabpaga (
    codditt    varchar(12) not null,
    tb_codpaga integer not null default 0,
    tb_despaga varchar(60) not null default '',
    tb_tippaga integer not null default 0,
    tb_codstpg integer not null default 0,
    primary key (codditt, tb_codpaga)
);

-- Purchase types for the VAT grid (TABTACQ, read by LeggiTabellaSemplice).
create table tabtacq (
    codditt    varchar(12) not null,
    tb_codtacq varchar(1) not null default ' ',
    tb_destacq varchar(60) not null default '',
    primary key (codditt, tb_codtacq)
);

-- VAT registers per type, number and year (GetTabduriTabatti, GetnRegIvaPerAnno).
create table tabduri (
    codditt      varchar(12) not null,
    tb_tiporeg   varchar(1) not null default ' ',
    tb_nreg      integer not null default 0,
    tb_anno      integer not null default 0,
    tb_desregi   varchar(60) not null default '',
    tb_ucodatti  integer not null default 0,
    tb_regautotr varchar(1) not null default 'N',
    tb_ftfig     varchar(1) not null default 'N',
    tb_tiponume  integer not null default 0,
    tb_tipoprot  integer not null default 0,
    tb_serfatt   varchar(10) not null default ' ',
    tb_sernoac   varchar(10) not null default ' ',
    tb_sernoad   varchar(10) not null default ' ',
    primary key (codditt, tb_tiporeg, tb_nreg, tb_anno)
);

-- VAT activities (joined to tabduri on tb_ucodatti).
create table tabatti (
    codditt       varchar(12) not null,
    tb_codatti    integer not null default 0,
    tb_desatti    varchar(60) not null default '',
    tb_prorata    varchar(1) not null default 'N',
    tb_aliqesen   numeric(18,6) not null default 0,
    tb_beniusat   varchar(1) not null default 'N',
    tb_codusatdef integer not null default 0,
    tb_ventilcorr varchar(1) not null default 'N',
    tb_flvenesd   varchar(1) not null default 'N',
    tb_agricsem   varchar(1) not null default 'N',
    tb_atmentri   varchar(1) not null default 'M',
    tb_subforn    varchar(1) not null default 'N',
    primary key (codditt, tb_codatti)
);

-- VAT register print (bollato) status: last printed date/registration per register and year.
create table tabregb (
    codditt    varchar(12) not null,
    tb_tiporeg varchar(1) not null default ' ',
    tb_nreg    integer not null default 0,
    tb_anno    integer not null default 0,
    tb_dtulst  timestamp not null default '1900-01-01',
    tb_rgulst  integer not null default 0,
    primary key (codditt, tb_tiporeg, tb_nreg, tb_anno)
);

-- Numbering (LegNuma/AggNuma/LegAggRegcDitt): last number per kind, series and year.
create table tabnuma (
    codditt     varchar(12) not null,
    tb_numtipo  varchar(3) not null default ' ',
    tb_numserie varchar(20) not null default ' ',
    tb_numanno  integer not null default 0,
    tb_numprog  integer not null default 0,
    tb_numval   integer not null default 0,
    primary key (codditt, tb_numtipo, tb_numserie, tb_numanno)
);

-- Company accounting settings (ANADITAC), one row per company.
create table anaditac (
    codditt      varchar(12) not null,
    ac_percint   varchar(1) not null default 'N',
    ac_gesived   varchar(1) not null default 'N',
    ac_flrifboi  varchar(1) not null default 'N',
    ac_cespint   varchar(1) not null default 'N',
    ac_geststanz varchar(1) not null default 'N',
    ac_gprincomp varchar(1) not null default 'N',
    ac_flgiobol  varchar(1) not null default 'N',
    ac_gestefcc  varchar(1) not null default 'N',
    ac_collmgdi  varchar(1) not null default 'N',
    primary key (codditt)
);

-- Company fixed-asset settings (ANADITACS), one row per company.
create table anaditacs (
    codditt        varchar(12) not null,
    acs_cespint    varchar(1) not null default 'N',
    acs_tipoamcont varchar(1) not null default 'F',
    primary key (codditt)
);

-- Company settings per fiscal year (ANADITACE): sector-studies flag.
create table anaditace (
    codditt     varchar(12) not null,
    ae_escomp   integer not null default 0,
    ae_stutpass varchar(1) not null default 'N',
    primary key (codditt, ae_escomp)
);

-- Company sector-activity points per fiscal year (ANADITASD, pn_codstsa).
create table anaditasd (
    codditt     varchar(12) not null,
    asd_escomp  integer not null default 0,
    asd_codstsa integer not null default 0,
    asd_descr   varchar(60) not null default '',
    primary key (codditt, asd_escomp, asd_codstsa)
);

-- Company VAT data per year (ANAZIVA).
create table anaziva (
    codditt     varchar(12) not null,
    ai_anno     integer not null default 0,
    ai_verdociva integer not null default 0,
    primary key (codditt, ai_anno)
);

-- Fixed-asset registry (ANACESP).
create table anacesp (
    codditt      varchar(12) not null,
    ae_codcesp   integer not null default 0,
    ae_descr1    varchar(60) not null default '',
    ae_alorig    numeric(18,6) not null default 0,
    ae_cespcoll  integer not null default 0,
    primary key (codditt, ae_codcesp)
);

-- Withholding payees (percipienti) with their withholding defaults.
create table percip (
    codditt    varchar(12) not null,
    pe_codper  integer not null default 0,
    pe_conto   integer not null default 0,
    pe_descr   varchar(60) not null default '',
    pe_7tipo   integer not null default 1,
    pe_7cdcau  integer not null default 0,
    pe_7perimp numeric(18,6) not null default 0,
    pe_7perrit numeric(18,6) not null default 0,
    pe_7percom numeric(18,6) not null default 0,
    pe_7perpre numeric(18,6) not null default 0,
    primary key (codditt, pe_codper)
);

-- Intent declarations (dichiarazioni d'intento) with their plafond.
create table dichint (
    codditt       varchar(12) not null,
    di_tipo       varchar(1) not null default 'C',
    di_anno       integer not null default 0,
    di_numero     integer not null default 0,
    di_conto      integer not null default 0,
    di_datini     timestamp not null default '1900-01-01',
    di_datfin     timestamp not null default '1900-01-01',
    di_impmaxplaf numeric(18,2) not null default 0,
    primary key (codditt, di_tipo, di_anno, di_numero)
);

-- Warehouse document headers linked to intent declarations (plafond from warehouse, CollegaMGDI).
create table testmag (
    codditt     varchar(12) not null,
    tm_tipork   varchar(1) not null default ' ',
    tm_anno     integer not null default 0,
    tm_serie    varchar(10) not null default ' ',
    tm_numdoc   integer not null default 0,
    tm_conto    integer not null default 0,
    tm_totdoc   numeric(18,2) not null default 0,
    tm_dianno   integer not null default 0,
    tm_dinumero integer not null default 0,
    primary key (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc)
);

-- Intra-EU (INTRA) movements generated from a registration (GetIntrac).
create table intrac (
    codditt   varchar(12) not null,
    ic_progr  integer not null default 0,
    ic_datreg timestamp not null default '1900-01-01',
    ic_numreg integer not null default 0,
    primary key (codditt, ic_progr)
);

-- Value days of a bank account for a causal (CLELBMENU.CalcolaDataValuta).
create table bancval (
    codditt    varchar(12) not null,
    bv_conto   integer not null default 0,
    bv_causale integer not null default 0,
    bv_giorni  integer not null default 0,
    primary key (codditt, bv_conto, bv_causale)
);
