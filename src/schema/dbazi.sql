-- Company database (DBAZI): the tables and columns that the jobs use, in their plainest form.

CREATE TABLE ordertbl (ot_nometab varchar(30), ot_perditta varchar(1), ot_instid int);

CREATE TABLE tabnuma (codditt varchar(12), tb_numtipo varchar(2), tb_numserie varchar(3), tb_numcodl int,
  tb_numprog int, tb_numprog2 int, tb_numdata datetime, tb_numdata2 datetime, tb_numflag varchar(1),
  tb_numflag2 varchar(1), tb_numval decimal(18,6), tb_numval2 decimal(18,6));

CREATE TABLE tabnumg (tb_numtipog varchar(2), tb_numserieg varchar(3), tb_numcodlg int, tb_numprogg int);

CREATE TABLE scaden (codditt varchar(12), sc_conto int);

CREATE TABLE prinot (codditt varchar(12), pn_conto int);

CREATE TABLE keymag (codditt varchar(12), km_conto int);

CREATE TABLE keyord (codditt varchar(12), ko_conto int);

CREATE TABLE keyprb (codditt varchar(12), km_conto int);

CREATE TABLE commess (codditt varchar(12), co_conto int);

CREATE TABLE statven (codditt varchar(12), sv_conto int, sv_codart varchar(50));

CREATE TABLE testrdo (codditt varchar(12), to_conto int);

CREATE TABLE ordlist (codditt varchar(12), ol_conto int, ol_codart varchar(50), ol_commeca int);

CREATE TABLE budvend (codditt varchar(12), bvd_conto int, bvd_codart varchar(50));

CREATE TABLE intrac (codditt varchar(12), ik_conto int);

CREATE TABLE nnchiam (codditt varchar(12), op_codchia int, op_conto int, op_coddest int);

CREATE TABLE testoff (codditt varchar(12), td_tipork varchar(1), td_conto int, td_codlead int, td_coddest int,
  td_coddest2 int);

CREATE TABLE leads (codditt varchar(12), le_codlead int, le_conto int, le_coddest int);

CREATE TABLE nnmatric (codditt varchar(12), rl_conto int);

CREATE TABLE nncontra (codditt varchar(12), nnc_conto int);

CREATE TABLE reoffconf (codditt varchar(12));

CREATE TABLE movdis (codditt varchar(12), md_codfigli varchar(50));

CREATE TABLE movoff (codditt varchar(12), mo_codart varchar(50));

CREATE TABLE movord (codditt varchar(12), mo_tipork varchar(1), mo_anno smallint, mo_serie varchar(3), mo_numord int,
  mo_codart varchar(50), mo_commeca int, mo_oatipo varchar(1), mo_oaanno smallint, mo_oaserie varchar(3), mo_oanum int,
  mo_oqtipo varchar(1), mo_oqanno smallint, mo_oqserie varchar(3), mo_oqnum int, mo_oqvers int);

CREATE TABLE movmag (codditt varchar(12), mm_tipork varchar(1), mm_anno smallint, mm_serie varchar(3), mm_numdoc int,
  mm_codart varchar(50), mm_commeca int, mm_ortipo varchar(1), mm_oranno smallint, mm_orserie varchar(3), mm_ornum int,
  mm_nptipo varchar(1), mm_npanno smallint, mm_npserie varchar(3), mm_npnum int);

CREATE TABLE movprb (codditt varchar(12), mm_tipork varchar(1), mm_anno smallint, mm_serie varchar(3), mm_numdoc int,
  mm_codart varchar(50), mm_commeca int, mm_ortipo varchar(1), mm_oranno smallint, mm_orserie varchar(3), mm_ornum int);

CREATE TABLE listprod (codditt varchar(12), lp_codart varchar(50), lp_commeca int);

CREATE TABLE tasks (codditt varchar(12), tsk_codart varchar(50), tsk_commeca int);

CREATE TABLE budgetd (codditt varchar(12), bud_codart varchar(50));

CREATE TABLE rappnc (codditt varchar(12), nc_codart varchar(50));

CREATE TABLE artdefx (codditt varchar(12), adx_codart varchar(50));

CREATE TABLE nnmatrics (codditt varchar(12), rl_codart varchar(50), rl_conto int, rl_coddest int);

CREATE TABLE priana (codditt varchar(12), pa_commeca int);

CREATE TABLE lotcdef (codditt varchar(12), ld_codart varchar(50), ld_commeca int);

CREATE TABLE prevent (codditt varchar(12), pre_commeca int);

CREATE TABLE comop (codditt varchar(12), cop_commeca int);

CREATE TABLE anagra (codditt varchar(12), an_conto int, an_descr1 varchar(50), an_tipo varchar(1));

CREATE TABLE destdiv (codditt varchar(12), dd_conto int, dd_coddest int, dd_nomdest varchar(50));

CREATE TABLE mpallet (codditt varchar(12), mp_idpall int, mp_conto int, mp_coddest int);

CREATE TABLE nncontras (codditt varchar(12), nnc_numcontr int, nnc_conto int, nnc_coddest int);

CREATE TABLE nnprepag (codditt varchar(12), nnp_numprep int, nnp_conto int, nnp_coddest int);

CREATE TABLE organig (codditt varchar(12), og_progr int, og_conto int, og_coddest int, og_codlead int,
  og_codruaz varchar(10), og_servdeleted varchar(1), og_old varchar(1), og_dtfine datetime);

CREATE TABLE orgaruoli (codditt varchar(12), og_progr int, og_codruaz varchar(10));

CREATE TABLE tabmaga (codditt varchar(12), tb_codmaga int, tb_magconto int, tb_coddest int, tb_desmaga varchar(30),
  tb_magass int, tb_codstab int);

CREATE TABLE testmag (codditt varchar(12), tm_tipork varchar(1), tm_anno smallint, tm_serie varchar(3), tm_numdoc int,
  tm_conto int, tm_coddest int, tm_coddest2 int);

CREATE TABLE testprb (codditt varchar(12), tm_tipork varchar(1), tm_conto int, tm_coddest int, tm_coddest2 int);

CREATE TABLE testord (codditt varchar(12), td_tipork varchar(1), td_anno smallint, td_serie varchar(3), td_numord int,
  td_conto int, td_coddest int, td_coddest2 int, td_retail varchar(1));

CREATE TABLE testpac (codditt varchar(12), tp_anno smallint, tp_conto int, tp_coddest int, tp_coddest2 int);

CREATE TABLE artico (codditt varchar(12), ar_codart varchar(50), ar_codroot varchar(50), ar_unmis varchar(3),
  ar_unmis2 varchar(3), ar_confez2 varchar(3), ar_um4 varchar(3));

CREATE TABLE testmags (codditt varchar(12), tms_tipork varchar(1), tms_anno smallint, tms_serie varchar(3),
  tms_numdoc int);

CREATE TABLE testords (codditt varchar(12), tds_tipork varchar(1), tds_anno smallint, tds_serie varchar(3),
  tds_numdoc int);

CREATE TABLE testmagc (codditt varchar(12), tm_tipork varchar(1), tm_anno smallint, tm_serie varchar(3), tm_numdoc int,
  tm_retail varchar(1));

CREATE TABLE tabumis (codditt varchar(12), tb_codumis varchar(3));

CREATE TABLE tabesco (codditt varchar(12), tb_codesco int, tb_dtineser datetime, tb_dtfieser datetime);

CREATE TABLE release (rel_sw varchar(20), rel_maior int, rel_pers int);

CREATE TABLE ttkeys (codditt varchar(12), instid int, ke_codart varchar(50), ke_datreg datetime, ke_tipork varchar(1),
  ke_anno smallint, ke_serie varchar(3), ke_numdoc int, ke_vers int, ke_rigaa varchar(50));

CREATE TABLE tabtpbf (codditt varchar(12), tb_codtpbf int, tb_codcauc int);

CREATE TABLE tabcauc (tb_codcauc int, tb_tipmov varchar(1));

CREATE TABLE tabanaz (codditt varchar(12));

CREATE TABLE attprevc (codditt varchar(12), ap_codattp int);

CREATE TABLE tabcove (codditt varchar(12), tb_codcove int, tb_descove varchar(30), tb_concove int, ts varbinary(8));

CREATE TABLE tabcovp (tb_codcovp int, tb_codpcon varchar(20), tb_descovp varchar(30));

CREATE TABLE tabling (tb_codling varchar(3), tb_desling varchar(30));

CREATE TABLE tabstab (codditt varchar(12), tb_codstab int, tb_desstab varchar(30));

CREATE TABLE tabpaga (tb_codpaga int, tb_despaga varchar(30), tb_concassp int);

CREATE TABLE tabcovg (tb_codcovg int, tb_descovg varchar(30));

CREATE TABLE actlog (al_progr int IDENTITY(1,1), codditt varchar(12), al_nomogglog varchar(30), al_nomtab varchar(30),
  al_tipoogglog varchar(1), al_tabprim varchar(1), al_desogglog varchar(255), al_data datetime, al_opnome varchar(20),
  al_nomprog varchar(30), al_tipoop varchar(1), al_key varchar(255), al_dati varchar(4000), al_progrpadr int);
