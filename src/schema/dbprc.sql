-- Process database (DBPRC, arcproc): the tables and columns that the jobs use, in their plainest form.

CREATE TABLE ordertbl (ot_nometab varchar(30), ot_perditta varchar(1), ot_instid int);

CREATE TABLE dalconf (dl_nome varchar(30), dl_nometab varchar(30), dl_campichiave varchar(200),
  dl_descampo varchar(50), dl_tipocampichiave varchar(50), dl_perditta varchar(1), dl_db varchar(1),
  dl_prefisso varchar(10));

CREATE TABLE regdir (rd_liv1 varchar(30), rd_liv2 varchar(30), rd_liv3 varchar(30), rd_diput varchar(1),
  rd_dipaz varchar(1), rd_diptdoc varchar(1));

CREATE TABLE regprop (rp_liv1 varchar(30), rp_liv2 varchar(30), rp_liv3 varchar(30), rp_idut varchar(20),
  rp_idaz varchar(12), rp_idtdoc varchar(1), rp_nomprop varchar(50), rp_valprop varchar(255));

CREATE TABLE structlog (cb_nomogglog varchar(30), cb_nomtab varchar(30), cb_tabprim varchar(1),
  cb_sqlselect varchar(255), cb_descaselect varchar(255), cb_sqlkey varchar(255));

CREATE TABLE actlog (al_progr int IDENTITY(1,1), codditt varchar(12), al_nomogglog varchar(30), al_nomtab varchar(30),
  al_tipoogglog varchar(1), al_tabprim varchar(1), al_desogglog varchar(255), al_data datetime, al_opnome varchar(20),
  al_nomprog varchar(30), al_tipoop varchar(1), al_key varchar(255), al_dati varchar(4000), al_progrpadr int);

CREATE TABLE abi (abiabi varchar(5), abibanc varchar(50));

CREATE TABLE profil (prf_codice varchar(20), prf_nome varchar(50));

CREATE TABLE trcval (trv_codice varchar(20), trv_valbus varchar(50));
