-- Process database (DBPRC, arcproc): the tables and columns that the jobs use, in their plainest form.

CREATE TABLE ordertbl (ot_nometab varchar(30), ot_perditta varchar(1), ot_instid int);

CREATE TABLE dalconf (dl_nome varchar(30), dl_nometab varchar(30), dl_campichiave varchar(200),
  dl_descampo varchar(50), dl_tipocampichiave varchar(50), dl_perditta varchar(1), dl_db varchar(1),
  dl_prefisso varchar(10));

CREATE TABLE regdir (rd_liv1 varchar(30), rd_liv2 varchar(30), rd_liv3 varchar(30), rd_diput varchar(1),
  rd_dipaz varchar(1), rd_diptdoc varchar(1));

CREATE TABLE regprop (rp_liv1 varchar(30), rp_liv2 varchar(30), rp_liv3 varchar(30), rp_idut varchar(20),
  rp_idaz varchar(12), rp_idtdoc varchar(1), rp_nomprop varchar(50), rp_valprop varchar(255));
