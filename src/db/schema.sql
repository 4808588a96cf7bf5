-- SytaVan schema for PostgreSQL 15.
-- Plain DDL: lower-case unquoted names, primary keys only (no foreign keys, other indexes, triggers
-- or functions). Run on an empty schema.
-- Types: codes/numbers integer; quantities, prices, values, discounts numeric(18,6); flags char(1);
-- text varchar; dates timestamp (never date), nullable with no default.

-- order header (TESTA et_ <-> td_; et_numdoc = td_numord, et_datdoc = td_datord)
create table testord (
    codditt varchar(12) not null,
    td_tipork char(1) not null,
    td_anno integer not null,
    td_serie varchar(3) not null,
    td_numord integer not null,
    td_abi integer default 0,
    td_acuradi char(1) default ' ',
    td_alfpar varchar(10) default ' ', -- series references are wider than a series: TestSerieMaxLen cuts them
    td_annpar integer default 0,
    td_aperto char(1) default 'N',
    td_aspetto varchar(255) default '',
    td_banc1 varchar(255) default '',
    td_banc2 varchar(255) default '',
    td_blocco char(1) default 'N',
    td_cab integer default 0,
    td_cambio numeric(18,6) default 0,
    td_caustra integer default 0,
    td_cig varchar(50) default '',
    td_codagen integer default 0,
    td_codagen2 integer default 0,
    td_codaspe integer default 0,
    td_codattp integer default 0,
    td_codcena integer default 0,
    td_codcfam varchar(50) default ' ',
    td_codchia integer default 0,
    td_codcli integer default 0,
    td_coddest integer default 0,
    td_coddest2 integer default 0,
    td_codese integer default 0,
    td_codpaga integer default 0,
    td_codstag integer default 0,
    td_codtes integer default 0,
    td_codtes2 integer default 0,
    td_codtes3 integer default 0,
    td_codtes4 integer default 0,
    td_codtes5 integer default 0,
    td_codtes6 integer default 0,
    td_commeca integer default 0,
    td_confermato char(1) default 'N',
    td_consggconf integer default 0,
    td_contfatt integer default 0,
    td_conto integer default 0,
    td_controp integer default 0,
    td_cup varchar(50) default '',
    td_datapag timestamp,
    td_datcons timestamp,
    td_datord timestamp,
    td_datpar timestamp,
    td_datpromo timestamp,
    td_datsca_1 timestamp,
    td_datsca_2 timestamp,
    td_datsca_3 timestamp,
    td_datsca_4 timestamp,
    td_datsca_5 timestamp,
    td_datsca_6 timestamp,
    td_datsca_7 timestamp,
    td_datsca_8 timestamp,
    td_flboll char(1) default 'N',
    td_flevas char(1) default 'N',
    td_flspinc char(1) default 'N',
    td_flstam char(1) default 'N',
    td_impsca_1 numeric(18,6) default 0,
    td_impsca_2 numeric(18,6) default 0,
    td_impsca_3 numeric(18,6) default 0,
    td_impsca_4 numeric(18,6) default 0,
    td_impsca_5 numeric(18,6) default 0,
    td_impsca_6 numeric(18,6) default 0,
    td_impsca_7 numeric(18,6) default 0,
    td_impsca_8 numeric(18,6) default 0,
    td_impscav_1 numeric(18,6) default 0,
    td_impscav_2 numeric(18,6) default 0,
    td_impscav_3 numeric(18,6) default 0,
    td_impscav_4 numeric(18,6) default 0,
    td_impscav_5 numeric(18,6) default 0,
    td_impscav_6 numeric(18,6) default 0,
    td_impscav_7 numeric(18,6) default 0,
    td_impscav_8 numeric(18,6) default 0,
    td_listino integer default 0,
    td_magaz integer default 0,
    td_magaz2 integer default 0,
    td_magimp integer default 0,
    td_note varchar(4000) default '',
    td_numpar integer default 0,
    td_opnome varchar(60) default '',
    td_organig integer default 0,
    td_orpromo timestamp,
    td_porto varchar(50) default '',
    td_riferim varchar(255),
    td_riferimpa varchar(255) default '',
    td_rilasciato char(1) default 'N',
    td_scont1 numeric(18,6) default 0,
    td_scont2 numeric(18,6) default 0,
    td_scopag numeric(18,6) default 0,
    td_scorpo char(1) default 'N',
    td_soloasa char(1) default 'N',
    td_sospeso char(1) default 'N',
    td_speacc numeric(18,6) default 0,
    td_speaccv numeric(18,6) default 0,
    td_speimb numeric(18,6) default 0,
    td_speimbv numeric(18,6) default 0,
    td_subcommeca varchar(50) default ' ',
    td_tipobf integer default 0,
    td_tippaga_1 integer default 0,
    td_tippaga_2 integer default 0,
    td_tippaga_3 integer default 0,
    td_tippaga_4 integer default 0,
    td_tippaga_5 integer default 0,
    td_tippaga_6 integer default 0,
    td_tippaga_7 integer default 0,
    td_tippaga_8 integer default 0,
    td_ultagg timestamp,
    td_valuta integer default 0,
    td_vers integer default 0,
    td_vettor integer default 0,
    td_vettor2 integer default 0,
    primary key (codditt, td_tipork, td_anno, td_serie, td_numord)
);

-- order rows (CORPO/CORPOIMP ec_ <-> mo_)
create table movord (
    codditt varchar(12) not null,
    mo_tipork char(1) not null,
    mo_anno integer not null,
    mo_serie varchar(3) not null,
    mo_numord integer not null,
    mo_riga integer not null,
    mo_aperto char(1) default 'N',
    mo_autoriz char(1) default 'N',
    mo_codart varchar(50) default ' ',
    mo_codcena integer default 0,
    mo_codcfam varchar(50) default ' ',
    mo_codclie integer default 0,
    mo_coddivi integer default 0,
    mo_codiva integer default 0,
    mo_codlavo integer default 0,
    mo_codpf varchar(50) default '',
    mo_codrepr1 integer default 0,
    mo_codrepr1out integer default 0,
    mo_codrepr2 integer default 0,
    mo_codrepr2out integer default 0,
    mo_codrepr3 integer default 0,
    mo_codrepr3out integer default 0,
    mo_codrepr4 integer default 0,
    mo_codrepr4out integer default 0,
    mo_codrepr5 integer default 0,
    mo_codrepr5out integer default 0,
    mo_codrepr6 integer default 0,
    mo_codrepr6out integer default 0,
    mo_codtpro integer default 0,
    mo_coleva numeric(18,6) default 0,
    mo_colli numeric(18,6) default 0,
    mo_colpre numeric(18,6) default 0,
    mo_commeca integer default 0,
    mo_commen varchar(255) default '',
    mo_confermato char(1) default 'N',
    mo_consggconf integer default 0,
    mo_contocontr integer default 0,
    mo_controp integer default 0,
    mo_datcons timestamp,
    mo_datconsor timestamp,
    mo_datfin timestamp,
    mo_datini timestamp,
    mo_descr varchar(255) default '',
    mo_desint varchar(255) default '',
    mo_dtvaldb timestamp,
    mo_fase integer default 0,
    mo_flcom char(1) default 'N',
    mo_flelab char(1) default 'N',
    mo_flevapre char(1) default 'C',
    mo_flevas char(1) default 'C',
    mo_flforf char(1) default 'N',
    mo_flkit char(1) default ' ',
    mo_flprov1mod char(1) default ' ',
    mo_flprov2mod char(1) default ' ',
    mo_flprzmod char(1) default ' ',
    mo_flprznet char(1) default 'N',
    mo_flsc1mod char(1) default ' ',
    mo_flsc2mod char(1) default ' ',
    mo_flsc3mod char(1) default ' ',
    mo_flsc4mod char(1) default ' ',
    mo_flsc5mod char(1) default ' ',
    mo_flsc6mod char(1) default ' ',
    mo_ktriga integer default 0,
    mo_lotto integer default 0,
    mo_magaz integer default 0,
    mo_magaz2 integer default 0,
    mo_matric varchar(50) default ' ',
    mo_misura1 numeric(18,6) default 0,
    mo_misura2 numeric(18,6) default 0,
    mo_misura3 numeric(18,6) default 0,
    mo_netpid varchar(50) default '',
    mo_note varchar(4000) default '',
    mo_oaanno integer default 0,
    mo_oacoldis numeric(18,6) default 0,
    mo_oanum integer default 0,
    mo_oaqtadis numeric(18,6) default 0,
    mo_oaqtapdis numeric(18,6) default 0,
    mo_oariga integer default 0,
    mo_oasalcon char(1) default 'C',
    mo_oaserie varchar(10) default '', -- as td_alfpar
    mo_oatipo char(1) default '',
    mo_oavaldis numeric(18,6) default 0,
    mo_oqanno integer default 0,
    mo_oqnum integer default 0,
    mo_oqriga integer default 0,
    mo_oqsalcon char(1) default 'C',
    mo_oqserie varchar(10) default '', -- as td_alfpar
    mo_oqtipo char(1) default '',
    mo_oqvers integer default 0,
    mo_perqta numeric(18,6) default 1,
    mo_pmqtadis numeric(18,6) default 0,
    mo_pmsalcon char(1) default 'C',
    mo_pmtaskid integer default 0,
    mo_pmvaldis numeric(18,6) default 0,
    mo_prelist numeric(18,6) default 0,
    mo_preziva numeric(18,6) default 0,
    mo_prezivav numeric(18,6) default 0,
    mo_prezvalc numeric(18,6) default 0,
    mo_prezzo numeric(18,6) default 0,
    mo_prov1percdiff numeric(18,6) default 0,
    mo_prov2percdiff numeric(18,6) default 0,
    mo_provv numeric(18,6) default 0,
    mo_provv2 numeric(18,6) default 0,
    mo_przp numeric(18,6) default 0,
    mo_przpiva numeric(18,6) default 0,
    mo_przpval numeric(18,6) default 0,
    mo_qtap numeric(18,6) default 0,
    mo_qtapeva numeric(18,6) default 0,
    mo_qtappre numeric(18,6) default 0,
    mo_quaeva numeric(18,6) default 0,
    mo_quant numeric(18,6) default 0,
    mo_quapre numeric(18,6) default 0,
    mo_ricimp char(1) default 'N',
    mo_rigaor integer default 0,
    mo_rilasciato char(1) default 'N',
    mo_scont1 numeric(18,6) default 0,
    mo_scont2 numeric(18,6) default 0,
    mo_scont3 numeric(18,6) default 0,
    mo_scont4 numeric(18,6) default 0,
    mo_scont5 numeric(18,6) default 0,
    mo_scont6 numeric(18,6) default 0,
    mo_scontp numeric(18,6) default 0,
    mo_scontv numeric(18,6) default 0,
    mo_scpercdiff numeric(18,6) default 0,
    mo_serieor varchar(3) default '',
    mo_stasino char(1) default 'S',
    mo_subcommeca varchar(50) default ' ',
    mo_tctaglia varchar(3) default ' ',
    mo_tiporiga char(1) default ' ',
    mo_tiporkor char(1) default '',
    mo_ubicaz varchar(50) default ' ',
    mo_ultagg timestamp,
    mo_ump varchar(3) default ' ',
    mo_umprz char(1) default ' ',
    mo_unmis varchar(3) default '',
    mo_valore numeric(18,6) default 0,
    mo_valoremm numeric(18,6) default 0,
    mo_valorev numeric(18,6) default 0,
    mo_verdb integer default 0,
    mo_vers integer default 0,
    mo_vprovv numeric(18,6) default 0,
    mo_vprovv2 numeric(18,6) default 0,
    primary key (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga)
);

-- size/colour grid per row (CORPOTC/CORPOIMPTC ec_ <-> mo_)
create table movordtc (
    codditt varchar(12) not null,
    mo_tipork char(1) not null,
    mo_anno integer not null,
    mo_serie varchar(3) not null,
    mo_numord integer not null,
    mo_riga integer not null,
    mo_quant01 numeric(18,6) default 0,
    mo_quant02 numeric(18,6) default 0,
    mo_quant03 numeric(18,6) default 0,
    mo_quant04 numeric(18,6) default 0,
    mo_quant05 numeric(18,6) default 0,
    mo_quant06 numeric(18,6) default 0,
    mo_quant07 numeric(18,6) default 0,
    mo_quant08 numeric(18,6) default 0,
    mo_quant09 numeric(18,6) default 0,
    mo_quant10 numeric(18,6) default 0,
    mo_quant11 numeric(18,6) default 0,
    mo_quant12 numeric(18,6) default 0,
    mo_quant13 numeric(18,6) default 0,
    mo_quant14 numeric(18,6) default 0,
    mo_quant15 numeric(18,6) default 0,
    mo_quant16 numeric(18,6) default 0,
    mo_quant17 numeric(18,6) default 0,
    mo_quant18 numeric(18,6) default 0,
    mo_quant19 numeric(18,6) default 0,
    mo_quant20 numeric(18,6) default 0,
    mo_quant21 numeric(18,6) default 0,
    mo_quant22 numeric(18,6) default 0,
    mo_quant23 numeric(18,6) default 0,
    mo_quant24 numeric(18,6) default 0,
    mo_quaeva01 numeric(18,6) default 0,
    mo_quaeva02 numeric(18,6) default 0,
    mo_quaeva03 numeric(18,6) default 0,
    mo_quaeva04 numeric(18,6) default 0,
    mo_quaeva05 numeric(18,6) default 0,
    mo_quaeva06 numeric(18,6) default 0,
    mo_quaeva07 numeric(18,6) default 0,
    mo_quaeva08 numeric(18,6) default 0,
    mo_quaeva09 numeric(18,6) default 0,
    mo_quaeva10 numeric(18,6) default 0,
    mo_quaeva11 numeric(18,6) default 0,
    mo_quaeva12 numeric(18,6) default 0,
    mo_quaeva13 numeric(18,6) default 0,
    mo_quaeva14 numeric(18,6) default 0,
    mo_quaeva15 numeric(18,6) default 0,
    mo_quaeva16 numeric(18,6) default 0,
    mo_quaeva17 numeric(18,6) default 0,
    mo_quaeva18 numeric(18,6) default 0,
    mo_quaeva19 numeric(18,6) default 0,
    mo_quaeva20 numeric(18,6) default 0,
    mo_quaeva21 numeric(18,6) default 0,
    mo_quaeva22 numeric(18,6) default 0,
    mo_quaeva23 numeric(18,6) default 0,
    mo_quaeva24 numeric(18,6) default 0,
    mo_quapre01 numeric(18,6) default 0,
    mo_quapre02 numeric(18,6) default 0,
    mo_quapre03 numeric(18,6) default 0,
    mo_quapre04 numeric(18,6) default 0,
    mo_quapre05 numeric(18,6) default 0,
    mo_quapre06 numeric(18,6) default 0,
    mo_quapre07 numeric(18,6) default 0,
    mo_quapre08 numeric(18,6) default 0,
    mo_quapre09 numeric(18,6) default 0,
    mo_quapre10 numeric(18,6) default 0,
    mo_quapre11 numeric(18,6) default 0,
    mo_quapre12 numeric(18,6) default 0,
    mo_quapre13 numeric(18,6) default 0,
    mo_quapre14 numeric(18,6) default 0,
    mo_quapre15 numeric(18,6) default 0,
    mo_quapre16 numeric(18,6) default 0,
    mo_quapre17 numeric(18,6) default 0,
    mo_quapre18 numeric(18,6) default 0,
    mo_quapre19 numeric(18,6) default 0,
    mo_quapre20 numeric(18,6) default 0,
    mo_quapre21 numeric(18,6) default 0,
    mo_quapre22 numeric(18,6) default 0,
    mo_quapre23 numeric(18,6) default 0,
    mo_quapre24 numeric(18,6) default 0,
    mo_qtadis01 numeric(18,6) default 0,
    mo_qtadis02 numeric(18,6) default 0,
    mo_qtadis03 numeric(18,6) default 0,
    mo_qtadis04 numeric(18,6) default 0,
    mo_qtadis05 numeric(18,6) default 0,
    mo_qtadis06 numeric(18,6) default 0,
    mo_qtadis07 numeric(18,6) default 0,
    mo_qtadis08 numeric(18,6) default 0,
    mo_qtadis09 numeric(18,6) default 0,
    mo_qtadis10 numeric(18,6) default 0,
    mo_qtadis11 numeric(18,6) default 0,
    mo_qtadis12 numeric(18,6) default 0,
    mo_qtadis13 numeric(18,6) default 0,
    mo_qtadis14 numeric(18,6) default 0,
    mo_qtadis15 numeric(18,6) default 0,
    mo_qtadis16 numeric(18,6) default 0,
    mo_qtadis17 numeric(18,6) default 0,
    mo_qtadis18 numeric(18,6) default 0,
    mo_qtadis19 numeric(18,6) default 0,
    mo_qtadis20 numeric(18,6) default 0,
    mo_qtadis21 numeric(18,6) default 0,
    mo_qtadis22 numeric(18,6) default 0,
    mo_qtadis23 numeric(18,6) default 0,
    mo_qtadis24 numeric(18,6) default 0,
    primary key (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga)
);

-- production activities (phases) per row
create table attivit (
    codditt varchar(12) not null,
    at_tipork char(1) not null,
    at_anno integer not null,
    at_serie varchar(3) not null,
    at_numord integer not null,
    at_riga integer not null,
    at_fase integer not null,
    at_qtapr numeric(18,6) default 0,
    at_qtaes numeric(18,6) default 0,
    at_tempattees numeric(18,6) default 0,
    at_tempesees numeric(18,6) default 0,
    at_flevas char(1) default ' ',
    at_netpid varchar(50) default '',
    primary key (codditt, at_tipork, at_anno, at_serie, at_numord, at_riga, at_fase)
);

-- resources / work centres per activity
create table assris (
    codditt varchar(12) not null,
    as_tipork char(1) not null,
    as_anno integer not null,
    as_serie varchar(3) not null,
    as_numord integer not null,
    as_riga integer not null,
    as_fase integer not null,
    as_progr integer not null,
    as_codcent integer default 0,
    as_valore numeric(18,6) default 0,
    as_valmo numeric(18,6) default 0,
    as_controp integer default 0,
    as_contocontr integer default 0,
    primary key (codditt, as_tipork, as_anno, as_serie, as_numord, as_riga, as_fase, as_progr)
);

create table proesec (
    codditt varchar(12) not null,
    pe_tipork char(1) not null,
    pe_anno integer not null,
    pe_serie varchar(3) not null,
    pe_numord integer not null,
    primary key (codditt, pe_tipork, pe_anno, pe_serie, pe_numord)
);

-- company; dt_moduli* are module bitmasks
create table tabditt (
    codditt varchar(12) not null,
    dt_descr varchar(255) default '',
    dt_moduli integer default 0,
    dt_modulisup integer default 0,
    dt_moduliext integer default 0,
    primary key (codditt)
);

create table settings (
    codditt varchar(12) not null,
    st_programma varchar(30) not null,
    st_sezione varchar(30) not null,
    st_sottosez varchar(30) not null,
    st_chiave varchar(60) not null,
    st_valore varchar(255) default '',
    primary key (codditt, st_programma, st_sezione, st_sottosez, st_chiave)
);

create table tabvalu (
    codditt varchar(12) not null,
    tb_codvalu integer not null,
    tb_desvalu varchar(255) default '',
    tb_ndec integer default 0,
    primary key (codditt, tb_codvalu)
);

-- accounts: an_tipo 'C' customer, 'F' supplier, 'S' sub-account
create table anagra (
    codditt varchar(12) not null,
    an_conto integer not null,
    an_descr1 varchar(255) default '',
    an_descr2 varchar(255) default '',
    an_tipo char(1) default ' ',
    an_blocco char(1) default 'N',
    an_codling integer default 0,
    an_codpag integer default 0,
    an_listino integer default 0,
    an_fido numeric(18,6) default 0,
    primary key (codditt, an_conto)
);

create table artico (
    codditt varchar(12) not null,
    ar_codart varchar(50) not null,
    ar_descr varchar(255) default '',
    ar_unmis varchar(3) default '',
    ar_unmis2 varchar(3) default '',
    ar_conver numeric(18,6) default 0,
    ar_tipo char(1) default ' ',
    ar_gesfasi char(1) default ' ',
    ar_clascon integer default 0,
    ar_numecr integer default 0,
    ar_desint varchar(255) default '',
    ar_note varchar(4000) default '',
    ar_pesoca numeric(18,6) default 0,
    ar_stainv char(1) default ' ',
    ar_codtagl integer default 0,
    ar_gescomm char(1) default ' ',
    ar_coddb varchar(50) default '',
    ar_geslotti char(1) default ' ',
    ar_prezzo numeric(18,6) default 0,
    ar_costo numeric(18,6) default 0,
    primary key (codditt, ar_codart)
);

create table artval (
    codditt varchar(12) not null,
    ax_codart varchar(50) not null,
    ax_codling integer not null,
    ax_desint varchar(255) default '',
    primary key (codditt, ax_codart, ax_codling)
);

create table organig (
    codditt varchar(12) not null,
    og_progr integer not null,
    og_conto integer default 0,
    og_descont varchar(255) default '',
    og_descont2 varchar(255) default '',
    primary key (codditt, og_progr)
);

create table anaditac (
    codditt varchar(12) not null,
    ac_codditt varchar(12) not null,
    ac_flrifboi char(1) default ' ',
    primary key (codditt, ac_codditt)
);

create table anagca (
    codditt varchar(12) not null,
    ac_conto integer not null,
    ac_descr varchar(255) default '',
    ac_accperi char(1) default ' ',
    ac_richcena char(1) default ' ',
    ac_richcomm char(1) default ' ',
    ac_richcfam char(1) default ' ',
    ac_richdivi char(1) default ' ',
    ac_richcli char(1) default ' ',
    ac_richstab char(1) default ' ',
    ac_richarti char(1) default ' ',
    primary key (codditt, ac_conto)
);

create table tabcent (
    codditt varchar(12) not null,
    tb_codcent integer not null,
    tb_descent varchar(255) default '',
    tb_magterz integer default 0,
    primary key (codditt, tb_codcent)
);

create table tabcaum (
    codditt varchar(12) not null,
    tb_codcaum integer not null,
    tb_descaum varchar(255) default '',
    tb_esist integer default 0,
    tb_testci char(1) default ' ',
    tb_causec integer default 0,
    tb_codcacadd integer default 0,
    tb_codcacalv integer default 0,
    primary key (codditt, tb_codcaum)
);

create table tabpaga (
    codditt varchar(12) not null,
    tb_codpaga integer not null,
    tb_despaga varchar(255) default '',
    tb_tippaga integer default 0,
    tb_nrate integer default 0,
    tb_ggprima integer default 0,
    tb_ggtrarate integer default 0,
    primary key (codditt, tb_codpaga)
);

create table tabcaca (
    codditt varchar(12) not null,
    tb_codcaca integer not null,
    tb_descaca varchar(255) default '',
    tb_dval char(1) default ' ',
    tb_dqtapr char(1) default ' ',
    primary key (codditt, tb_codcaca)
);

create table tabtpbf (
    codditt varchar(12) not null,
    tb_codtpbf integer not null,
    tb_destpbf varchar(255) default '',
    tb_tmagimp integer default 0,
    tb_tcaumag integer default 0,
    tb_tcauscap integer default 0,
    primary key (codditt, tb_codtpbf)
);

create table tabcove (
    codditt varchar(12) not null,
    tb_codcove integer not null,
    tb_descove varchar(255) default '',
    tb_concove integer default 0,
    tb_concova integer default 0,
    tb_concova2 integer default 0,
    tb_concovag integer default 0,
    primary key (codditt, tb_codcove)
);

create table tabmaga (
    codditt varchar(12) not null,
    tb_codmaga integer not null,
    tb_desmaga varchar(255) default '',
    tb_codstab integer default 0,
    tb_flclavo char(1) default ' ',
    tb_conto integer default 0,
    primary key (codditt, tb_codmaga)
);

create table pecx (
    codditt varchar(12) not null,
    tb_cauqtapro integer default 0,
    primary key (codditt)
);

-- picking-note rows (mm_or* = source order row)
create table movmag (
    codditt varchar(12) not null,
    mm_tipork char(1) not null,
    mm_anno integer not null,
    mm_serie varchar(3) not null,
    mm_numdoc integer not null,
    mm_riga integer not null,
    mm_ortipo char(1) default ' ',
    mm_oranno integer default 0,
    mm_orserie varchar(3) default '',
    mm_ornum integer default 0,
    mm_orriga integer default 0,
    mm_flevas char(1) default ' ',
    mm_quant numeric(18,6) default 0,
    primary key (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga)
);

create table doclock (
    codditt varchar(12) not null,
    dl_tipork char(1) not null,
    dl_anno integer not null,
    dl_serie varchar(3) not null,
    dl_numord integer not null,
    dl_vers integer not null,
    dl_utente varchar(60) default '',
    dl_data timestamp,
    primary key (codditt, dl_tipork, dl_anno, dl_serie, dl_numord, dl_vers)
);

create table numera (
    codditt varchar(12) not null,
    nu_tipork varchar(2) not null,
    nu_serie varchar(3) not null,
    nu_anno integer not null,
    nu_numero integer default 0,
    primary key (codditt, nu_tipork, nu_serie, nu_anno)
);

-- work progress
create table avlavp (
    codditt varchar(12) not null,
    lce_tipork char(1) not null,
    lce_anno integer not null,
    lce_serie varchar(3) not null,
    lce_numord integer not null,
    lce_progr integer not null,
    lce_orriga integer default 0,
    lce_riga integer default 0,
    lce_codart varchar(50) default '',
    primary key (codditt, lce_tipork, lce_anno, lce_serie, lce_numord, lce_progr)
);

-- when and by whom the order was created
alter table testord add column td_datcrea timestamp;
alter table testord add column td_opcrea varchar(60) default '';

-- blocks of a document type: a row refuses that operation ('CANC' delete, 'SALVA' save) with its message
create table accconf (
    codditt varchar(12) not null,
    ak_tipork char(1) not null,
    ak_operazione varchar(10) not null,
    ak_messaggio varchar(255) default '',
    primary key (codditt, ak_tipork, ak_operazione)
);

-- requests for quotation linked to an order
create table rdacoll (
    codditt varchar(12) not null,
    rc_tipork char(1) not null,
    rc_anno integer not null,
    rc_serie varchar(3) not null,
    rc_numord integer not null,
    rc_numrda integer not null,
    primary key (codditt, rc_tipork, rc_anno, rc_serie, rc_numord, rc_numrda)
);

-- project-management movements on orders (an order that has some can't be recomputed)
create table movpm (
    codditt varchar(12) not null,
    pm_progr integer not null,
    pm_tipork char(1) not null,
    pm_anno integer not null,
    pm_serie varchar(3) not null,
    pm_numord integer not null,
    primary key (codditt, pm_progr)
);

-- associated firms: the firms (ad_codcage) a company is assigned to, first by ad_progr
create table accdito (
    codditt varchar(12) not null,
    ad_progr integer not null,
    ad_codcage integer default 0,
    primary key (codditt, ad_progr)
);

-- transit rows: order rows with a quantity to assign, under the key mt_ii, that a picking note is made from
create table motrans (
    codditt varchar(12) not null,
    mt_ii integer not null,
    mt_tipork char(1) not null,
    mt_anno integer not null,
    mt_serie varchar(3) not null,
    mt_numord integer not null,
    mt_riga integer not null,
    mt_codart varchar(50) default ' ',
    mt_fase integer default 0,
    mt_magaz integer default 0,
    mt_unmis varchar(3) default '',
    mt_lotto integer default 0,
    mt_quant numeric(18,6) default 0,
    mt_flevas char(1) default 'C',
    primary key (codditt, mt_ii, mt_tipork, mt_anno, mt_serie, mt_numord, mt_riga)
);

-- costs of an article for the under-cost test: ar_costo standard, ar_ultcos last, ar_cosmed average
alter table artico add column ar_ultcos numeric(18,6) default 0;
alter table artico add column ar_cosmed numeric(18,6) default 0;

-- open items of an account (sc_flsaldato 'S' = settled); the unpaid ones count in its credit exposure
create table scaden (
    codditt varchar(12) not null,
    sc_progr integer not null,
    sc_conto integer default 0,
    sc_impsca numeric(18,6) default 0,
    sc_flsaldato char(1) default 'N',
    primary key (codditt, sc_progr)
);

-- customer contracts and promotions (the header's et_codtes..et_codtes6); a promotion also has a time
-- band, cc_oraini..cc_orafin (their time of day)
create table contrcli (
    codditt varchar(12) not null,
    cc_codice integer not null,
    cc_conto integer default 0,
    cc_descr varchar(255) default '',
    cc_datini timestamp,
    cc_datfin timestamp,
    cc_oraini timestamp,
    cc_orafin timestamp,
    primary key (codditt, cc_codice)
);

-- CA fiscal years; tb_flca2 'S': the year is kept in CA2 (dual analytic accounting)
create table tabesca (
    codditt varchar(12) not null,
    tb_codesca integer not null,
    tb_desesca varchar(255) default '',
    tb_datini timestamp,
    tb_datfin timestamp,
    tb_flca2 char(1) default 'N',
    primary key (codditt, tb_codesca)
);

-- CA2 cost/revenue centres; tb_tipcena 'P' principal, another letter another kind
create table tabcena (
    codditt varchar(12) not null,
    tb_codcena integer not null,
    tb_descena varchar(255) default '',
    tb_tipcena char(1) default 'P',
    primary key (codditt, tb_codcena)
);

-- counterparts (TABCOVE codes) of the footer expenses et_speacc and et_speimb
alter table pecx add column if not exists tb_covespeacc integer default 0;
alter table pecx add column if not exists tb_covespeimb integer default 0;
-- the header's division, CA dimension of the footer expenses
alter table testord add column if not exists td_coddivi integer default 0;

-- bill of materials: the components of bill db_coddb (artico.ar_coddb), db_quant of each per unit made.
-- tabmaga.tb_flclavo tells whose the warehouse is: ' ' own, 'C' customers' goods worked in house,
-- 'T' a subcontractor's; tabcent.tb_magterz is the warehouse of the work centre.
create table diba (
    codditt varchar(12) not null,
    db_coddb varchar(50) not null,
    db_codcomp varchar(50) not null,
    db_quant numeric(18,6) default 0,
    primary key (codditt, db_coddb, db_codcomp)
);

-- calls (a quote's td_codchia)
create table nnchiam (
    codditt varchar(12) not null,
    op_codchia integer not null,
    op_commeca integer default 0,
    op_codcena integer default 0,
    op_codcfam varchar(50) default ' ',
    primary key (codditt, op_codchia)
);

-- released value of a source line (mo_quaeva/mo_coleva hold its released quantity and packages)
alter table movord add column mo_valeva numeric(18,6) default 0;

-- price lists (et_listino) and the price of each article in them
create table tablist (
    codditt varchar(12) not null,
    tb_codlist integer not null,
    tb_deslist varchar(255) default '',
    primary key (codditt, tb_codlist)
);

create table listini (
    codditt varchar(12) not null,
    lc_listino integer not null,
    lc_codart varchar(50) not null,
    lc_prezzo numeric(18,6) default 0,
    primary key (codditt, lc_listino, lc_codart)
);

-- discounts of a customer discount class (sc_clscan) on an article discount class (ar_clascon)
create table sconti (
    codditt varchar(12) not null,
    sc_clscan integer not null,
    sc_clascon integer not null,
    sc_scont1 numeric(18,6) default 0,
    sc_scont2 numeric(18,6) default 0,
    sc_scont3 numeric(18,6) default 0,
    sc_scont4 numeric(18,6) default 0,
    sc_scont5 numeric(18,6) default 0,
    sc_scont6 numeric(18,6) default 0,
    primary key (codditt, sc_clscan, sc_clascon)
);

-- VAT codes; the header's exemption code (et_codese) is one of them
create table tabciva (
    codditt varchar(12) not null,
    tb_codciva integer not null,
    tb_desciva varchar(255) default '',
    primary key (codditt, tb_codciva)
);

-- the account's own code of an article (supplier's or customer's article code)
create table codarfo (
    codditt varchar(12) not null,
    caf_codart varchar(50) not null,
    caf_conto integer not null,
    caf_codarfo varchar(50) default '',
    primary key (codditt, caf_codart, caf_conto)
);

-- attachments of a document
create table allole (
    codditt varchar(12) not null,
    ao_tipork char(1) not null,
    ao_anno integer not null,
    ao_serie varchar(3) not null,
    ao_numord integer not null,
    ao_progr integer not null,
    ao_nomfile varchar(255) default '',
    ao_descr varchar(255) default '',
    primary key (codditt, ao_tipork, ao_anno, ao_serie, ao_numord, ao_progr)
);

-- the quote an order was made from (DuplicaDoc from a Q)
alter table testord add column td_tipoprev char(1) default ' ';
alter table testord add column td_annoprev integer default 0;
alter table testord add column td_serieprev varchar(3) default ' ';
alter table testord add column td_numprev integer default 0;
