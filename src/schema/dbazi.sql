-- Company database (DBAZI): the tables and columns that the jobs use, in their plainest form.

CREATE TABLE ordertbl (ot_nometab varchar(30), ot_perditta varchar(1), ot_instid int);

CREATE TABLE tabnuma (codditt varchar(12), tb_numtipo varchar(2), tb_numserie varchar(3), tb_numcodl int, tb_numprog int, tb_numprog2 int,
  tb_numdata datetime, tb_numdata2 datetime, tb_numflag varchar(1), tb_numflag2 varchar(1), tb_numval decimal(18,6), tb_numval2 decimal(18,6));

CREATE TABLE tabnumg (tb_numtipog varchar(2), tb_numserieg varchar(3), tb_numcodlg int, tb_numprogg int);

-- C
CREATE TABLE tabanaz (codditt varchar(12));

CREATE TABLE anagra (codditt varchar(12), an_conto int, an_tipo varchar(1), an_descr1 varchar(50));

CREATE TABLE destdiv (codditt varchar(12), dd_conto int, dd_coddest int, dd_nomdest varchar(50));

CREATE TABLE attprevc (codditt varchar(12), ap_codattp int);

CREATE TABLE tabcove (codditt varchar(12), tb_codcove int, tb_descove varchar(30), tb_concove int, ts varbinary(8));

CREATE TABLE tabcovp (tb_codcovp int, tb_codpcon varchar(20), tb_descovp varchar(30));

CREATE TABLE tabling (tb_codling varchar(3), tb_desling varchar(30));

CREATE TABLE tabmaga (codditt varchar(12), tb_codmaga int, tb_desmaga varchar(30), tb_magass int, tb_magconto int, tb_coddest int, tb_codstab int);

CREATE TABLE tabstab (codditt varchar(12), tb_codstab int, tb_desstab varchar(30));

CREATE TABLE tabpaga (tb_codpaga int, tb_despaga varchar(30), tb_concassp int);

CREATE TABLE tabcovg (tb_codcovg int, tb_descovg varchar(30));

CREATE TABLE actlog (al_progr int IDENTITY(1,1), codditt varchar(12), al_nomogglog varchar(30), al_nomtab varchar(30), al_tipoogglog varchar(1), al_tabprim varchar(1),
  al_desogglog varchar(255), al_data datetime, al_opnome varchar(20), al_nomprog varchar(30), al_tipoop varchar(1), al_key varchar(255), al_dati varchar(4000), al_progrpadr int);
