-- Company database (DBAZI): the tables and columns that the jobs use, in their plainest form.

CREATE TABLE ordertbl (ot_nometab varchar(30), ot_perditta varchar(1), ot_instid int);

CREATE TABLE tabnuma (codditt varchar(12), tb_numtipo varchar(2), tb_numserie varchar(3), tb_numcodl int, tb_numprog int, tb_numprog2 int,
  tb_numdata datetime, tb_numdata2 datetime, tb_numflag varchar(1), tb_numflag2 varchar(1), tb_numval decimal(18,6), tb_numval2 decimal(18,6));

CREATE TABLE tabnumg (tb_numtipog varchar(2), tb_numserieg varchar(3), tb_numcodlg int, tb_numprogg int);

-- I
CREATE TABLE testord (codditt varchar(12), td_tipork varchar(1), td_anno smallint, td_serie varchar(3), td_numord int, td_datord datetime);

CREATE TABLE movord (codditt varchar(12), mo_tipork varchar(1), mo_anno smallint, mo_serie varchar(3), mo_numord int, mo_riga int, mo_descr varchar(40),
  mo_codart varchar(50), mo_fase smallint, mo_commeca int, mo_magaz smallint, mo_quant decimal(18,6), mo_quaeva decimal(18,6), mo_flevas varchar(1),
  mo_netpid varchar(50), mo_netpstatus varchar(3), mo_datcons datetime, mo_dtpianini datetime, mo_dtpianfin datetime, mo_dtrichini datetime,
  mo_dtrichfin datetime, mo_tiporkor varchar(1), mo_annoor smallint, mo_serieor varchar(3), mo_numordor int, mo_rigaor int);

CREATE TABLE movmag (codditt varchar(12), mm_tipork varchar(1), mm_anno smallint, mm_serie varchar(3), mm_numdoc int, mm_riga int, mm_codart varchar(50),
  mm_ortipo varchar(1), mm_oranno smallint, mm_orserie varchar(3), mm_ornum int, mm_orriga int);

CREATE TABLE artfasi (codditt varchar(12), af_codart varchar(50), af_fase smallint, af_descr varchar(40));

CREATE TABLE attivit (codditt varchar(12), at_tipork varchar(1), at_anno smallint, at_serie varchar(3), at_numord int, at_riga int, at_fase smallint,
  at_codlavo varchar(10), at_netpid varchar(50), at_qtapr decimal(18,6), at_qtaes decimal(18,6), at_tempattpr decimal(18,6), at_tempesepr decimal(18,6),
  at_dtpianini datetime, at_dtpianfin datetime, at_dtrichini datetime, at_dtrichfin datetime);

CREATE TABLE tablavo (codditt varchar(12), tb_codlavo varchar(10), tb_deslavo varchar(40));

CREATE TABLE assris (codditt varchar(12), as_tipork varchar(1), as_anno smallint, as_serie varchar(3), as_numord int, as_riga int, as_fase smallint, as_codcent int);

CREATE TABLE anagra (codditt varchar(12), an_conto int, an_descr1 varchar(50), an_tipo varchar(1), an_numdic varchar(20), an_numdicp varchar(20));

CREATE TABLE dichint (codditt varchar(12), di_tipo varchar(1), di_anno smallint, di_numero int, di_conto int, di_tipodich varchar(1), di_datainval datetime,
  di_datascad datetime, di_chiusa varchar(1));

CREATE TABLE prinot (codditt varchar(12), pn_datreg datetime, pn_numreg int, pn_riga int, pn_contocf int, pn_codiva int, pn_causale int, pn_csriga int,
  pn_dianno smallint, pn_dinumero int);

CREATE TABLE moviva (codditt varchar(12), mi_datreg datetime, mi_numreg int, mi_riga int);

CREATE TABLE tabciva (tb_codciva int, tb_tipiva varchar(1));

CREATE TABLE caucset (cs_codcauc int, cs_riga int);

CREATE TABLE testmag (codditt varchar(12), tm_tipork varchar(1), tm_anno smallint, tm_serie varchar(3), tm_numdoc int, tm_conto int, tm_flfatt varchar(1),
  tm_flcont varchar(1), tm_tiporkfat varchar(1), tm_annfat smallint, tm_alffat varchar(3), tm_numfat int);

CREATE TABLE testmagc (codditt varchar(12), tm_tipork varchar(1), tm_anno smallint, tm_serie varchar(3), tm_numdoc int, tm_dianno smallint, tm_dinumero int);

CREATE TABLE anaditac (codditt varchar(12), ac_mgdi varchar(1));
