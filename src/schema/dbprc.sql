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

-- A new installation's declarations of the company database's code tables.
INSERT INTO dalconf (dl_nome, dl_nometab, dl_campichiave, dl_descampo, dl_tipocampichiave, dl_perditta, dl_db, dl_prefisso) VALUES
  ('TABMAGA', 'tabmaga', 'tb_codmaga', 'tb_desmaga', 'N', 'S', 'D', 'tb_'),
  ('TABUMIS', 'tabumis', 'tb_codumis', '', 'S', 'S', 'D', 'tb_'),
  ('TABESCO', 'tabesco', 'tb_codesco', '', 'N', 'S', 'D', 'tb_'),
  ('TABTPBF', 'tabtpbf', 'tb_codtpbf', '', 'N', 'S', 'D', 'tb_'),
  ('TABCAUC', 'tabcauc', 'tb_codcauc', '', 'N', 'N', 'D', 'tb_'),
  ('TABCOVE', 'tabcove', 'tb_codcove', 'tb_descove', 'N', 'S', 'D', 'tb_'),
  ('TABCOVP', 'tabcovp', 'tb_codcovp;tb_codpcon', 'tb_descovp', 'N;S', 'N', 'D', 'tb_'),
  ('TABLING', 'tabling', 'tb_codling', 'tb_desling', 'S', 'N', 'D', 'tb_'),
  ('TABSTAB', 'tabstab', 'tb_codstab', 'tb_desstab', 'N', 'S', 'D', 'tb_'),
  ('TABPAGA', 'tabpaga', 'tb_codpaga', 'tb_despaga', 'N', 'N', 'D', 'tb_'),
  ('TABCOVG', 'tabcovg', 'tb_codcovg', 'tb_descovg', 'N', 'N', 'D', 'tb_'),
  ('TABVALU', 'tabvalu', 'tb_codvalu', '', 'N', 'N', 'D', 'tb_'),
  ('TABCIVA', 'tabciva', 'tb_codciva', '', 'N', 'N', 'D', 'tb_'),
  ('TABPCON', 'tabpcon', 'tb_codpcon', '', 'S', 'N', 'D', 'tb_'),
  ('TABGRUC', 'tabgruc', 'tb_codgruc;tb_codpcon', '', 'N;S', 'N', 'D', 'tb_'),
  ('TABCLAS', 'tabclas', 'tb_codclas;tb_codpcon', '', 'N;S', 'N', 'D', 'tb_'),
  ('TABMAST', 'tabmast', 'tb_codmast;tb_codpcon', '', 'N;S', 'N', 'D', 'tb_'),
  ('TABCOPE', 'tabcope', 'tb_codcope', '', 'N', 'S', 'D', 'tb_'),
  ('TABTACO', 'tabtaco', 'tb_codtaco', '', 'N', 'S', 'D', 'tb_'),
  ('TABTCHI', 'tabtchi', 'tb_codtchi', '', 'N', 'S', 'D', 'tb_'),
  ('TABLAVO', 'tablavo', 'tb_codlavo', 'tb_deslavo', 'S', 'S', 'D', 'tb_'),
  ('TABCAUM', 'tabcaum', 'tb_codcaum', '', 'N', 'N', 'D', 'tb_'),
  ('TABCACA', 'tabcaca', 'tb_codcaca', '', 'N', 'N', 'D', 'tb_'),
  ('TABPEVE', 'tabpeve', 'tb_codpeve', '', 'N', 'N', 'D', 'tb_'),
  ('TABPEAC', 'tabpeac', 'tb_codpeac', '', 'N', 'N', 'D', 'tb_'),
  ('TABSCBG', 'tabscbg', 'tb_codscbg', '', 'N', 'N', 'D', 'tb_'),
  ('TABSTPG', 'tabstpg', 'tb_codstpg', '', 'N', 'N', 'D', 'tb_');
