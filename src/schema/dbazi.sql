-- Company database (DBAZI): the tables and columns that the jobs use, in their plainest form.

CREATE TABLE ordertbl (ot_nometab varchar(30), ot_perditta varchar(1), ot_instid int);

CREATE TABLE tabnuma (codditt varchar(12), tb_numtipo varchar(2), tb_numserie varchar(3), tb_numcodl int, tb_numprog int, tb_numprog2 int,
  tb_numdata datetime, tb_numdata2 datetime, tb_numflag varchar(1), tb_numflag2 varchar(1), tb_numval decimal(18,6), tb_numval2 decimal(18,6));

CREATE TABLE tabnumg (tb_numtipog varchar(2), tb_numserieg varchar(3), tb_numcodlg int, tb_numprogg int);

-- F
CREATE TABLE ttkeys (instid int, codditt varchar(12), ke_progr int IDENTITY(1,1), ke_tipork varchar(1), ke_anno int, ke_serie varchar(3), ke_numdoc int,
  ke_riga int, ke_vers int, ke_lead int, ke_conto int, ke_coddest int, ke_tipo varchar(1), ke_datreg datetime, ke_olprogr int, ke_numrata int,
  ke_importo decimal(18,6));

CREATE TABLE priana2 (codditt varchar(12), pa2_progr int, pa2_rigarg int, pa2_escomp int, pa2_conto int, pa2_codcena int, pa2_codcfam varchar(6),
  pa2_commeca int, pa2_subcommeca varchar(20), pa2_idwbs int, pa2_coddivi int, pa2_codstab int, pa2_unmis varchar(3), pa2_quant decimal(18,6),
  pa2_quantda decimal(18,6), pa2_darave varchar(1), pa2_importo decimal(18,6), pa2_importoda decimal(18,6), pa2_idrigacontrop int,
  pa2_origine varchar(1), pa2_mmtipork varchar(1), pa2_mmanno int, pa2_mmserie varchar(3), pa2_mmnumdoc int, pa2_mmriga int, pa2_datdoc datetime,
  pa2_numdoc int, pa2_alfdoc varchar(3), pa2_datreg datetime, pa2_numreg int, pa2_riga int, pa2_datini datetime, pa2_datfin datetime,
  pa2_integr varchar(1), pa2_contocg int, pa2_codcaca int, pa2_lcerigaa int, pa2_codart varchar(50), pa2_fase int, pa2_codcli int,
  pa2_ultagg datetime, pa2_opnome varchar(20), pa2_mmtiporkt varchar(1));

CREATE TABLE testmag (codditt varchar(12), tm_tipork varchar(1), tm_anno int, tm_serie varchar(3), tm_numdoc int, tm_datdoc datetime, tm_codcli int,
  tm_conto int, tm_magimp int, tm_magaz int, tm_tipobf int, tm_speacc decimal(18,6), tm_speinc decimal(18,6), tm_speimb decimal(18,6),
  tm_bolli decimal(18,6), tm_codcena int, tm_codcfam varchar(6), tm_commeca int, tm_subcommeca varchar(20), tm_coddivi int, tm_ultagg datetime);

CREATE TABLE movmag (codditt varchar(12), mm_tipork varchar(1), mm_anno int, mm_serie varchar(3), mm_numdoc int, mm_riga int, mm_causale int,
  mm_magaz int, mm_magaz2 int, mm_controp int, mm_contocontr int, mm_quant decimal(18,6), mm_valore decimal(18,6), mm_unmis varchar(3),
  mm_codcena int, mm_codcfam varchar(6), mm_commeca int, mm_subcommeca varchar(20), mm_pmtaskid int, mm_coddivi int, mm_datini datetime,
  mm_datfin datetime, mm_codart varchar(50), mm_fase int, mm_ultagg datetime, mm_prtipo varchar(1), mm_pranno int, mm_prserie varchar(3),
  mm_prnum int, mm_prriga int);

CREATE TABLE keymag (codditt varchar(12), km_tipork varchar(1), km_anno int, km_serie varchar(3), km_numdoc int, km_riga int, km_causale int, km_magaz int);

CREATE TABLE lavcent (codditt varchar(12), lce_tipork varchar(1), lce_anno int, lce_serie varchar(3), lce_numdoc int, lce_riga int, lce_rigaa int,
  lce_controp int, lce_contocontr int, lce_valore decimal(18,6), lce_valmo decimal(18,6), lce_qtaes decimal(18,6), lce_qtascart decimal(18,6),
  lce_tempatte decimal(18,6), lce_tempese decimal(18,6), lce_codcena int, lce_codcfam varchar(6), lce_commeca int, lce_subcommeca varchar(20),
  lce_pmtaskid int);

CREATE TABLE tabcaum (tb_codcaum int, tb_testci varchar(1), tb_codcacadd int, tb_codcacalv int);

CREATE TABLE tabcaca (tb_codcaca int, tb_dqta varchar(1), tb_aqta varchar(1));

CREATE TABLE tabmaga (codditt varchar(12), tb_codmaga int, tb_codstab int, tb_flclavo varchar(1));

CREATE TABLE tabcove (codditt varchar(12), tb_codcove int, tb_concove int, tb_concova int, tb_concovag int, tb_concova2 int);

CREATE TABLE anagra (codditt varchar(12), an_conto int, an_flci varchar(1), an_agcontrop int);

CREATE TABLE anagca (codditt varchar(12), ac_conto int, ac_unmis varchar(3), ac_richcena varchar(1), ac_richcfam varchar(1), ac_richcomm varchar(1),
  ac_richdivi varchar(1), ac_richstab varchar(1), ac_richarti varchar(1), ac_richcli varchar(1));

CREATE TABLE tabesco (codditt varchar(12), tb_codesco int, tb_gestcadp varchar(1), tb_dtineser datetime, tb_dtfieser datetime);

CREATE TABLE tabpecx (codditt varchar(12), tb_cauqtapro int);

CREATE TABLE tabpeve (tb_codpeve int, tb_contrriac int, tb_contrriin int, tb_contrimba int, tb_contrribo int);

CREATE TABLE tabpeac (tb_codpeac int, tb_acontrriac int, tb_acontrriin int, tb_acontrimba int, tb_acontrribo int);

CREATE TABLE tabtpbf (codditt varchar(12), tb_codtpbf int, tb_codcacadd int);

CREATE TABLE caschebud (pb_tipork varchar(1), pb_codgrua int, pb_escompg int, pb_rev int, pb_codtcdc int, pb_coddica varchar(20), pb_riga int,
  pb_ordin int, pb_codscbg int, pb_tipovoc varchar(1), pb_tipoconsu varchar(1), pb_darave varchar(1));

CREATE TABLE tabscbg (tb_codscbg int, tb_ordin int);

CREATE TABLE cabudget (codditt varchar(12), bu_tipork varchar(1), bu_codgrua int, bu_escompg int, bu_rev int, bu_codtcdc int, bu_coddica varchar(20),
  bu_coddicv varchar(20), bu_riga int, bu_mese int, bu_anno int, bu_codcena int, bu_codcfam varchar(6), bu_commeca int, bu_coddivi int,
  bu_codstab int, bu_codart varchar(50), bu_fase int, bu_codcli int, bu_val decimal(18,6), bu_qta decimal(18,6), bu_valcon decimal(18,6),
  bu_qtacon decimal(18,6));

CREATE TABLE artico (codditt varchar(12), ar_codart varchar(50), ar_sotgru int);

CREATE TABLE contrda (codditt varchar(12), cd_codart varchar(50), cd_conto int, cd_codsgme int, cd_codcent int, cd_fase int, cd_codcaum int,
  cd_dtinval datetime, cd_dtfival datetime, cd_codtcon int, cd_codpcam int, cd_codclaq int, cd_codlivq int);

CREATE TABLE tasks (codditt varchar(12), tsk_commeca int, tsk_taskid int, tsk_uidpadre int, tsk_prevgrup varchar(1), tsk_darave varchar(1),
  tsk_tipotask varchar(1), tsk_gestcost varchar(1));

CREATE TABLE proeseb (codditt varchar(12), pes_commeca int, pes_esecid int, pes_taskid int, pes_qtaesec decimal(18,6), pes_workesec decimal(18,6),
  pes_salcon varchar(1), pes_pctworkcomp decimal(18,6), pes_diffwork decimal(18,6), pes_remworkdop decimal(18,6), pes_diffqta decimal(18,6),
  pes_remqtadop decimal(18,6), pes_costesec decimal(18,6), pes_data datetime, pes_diffcost decimal(18,6), pes_remcostdop decimal(18,6),
  pes_note varchar(255), pes_opnome varchar(20), pes_segno int, pes_tipork varchar(1), pes_ortipork varchar(1), pes_oranno int,
  pes_orserie varchar(3), pes_ornum int, pes_orriga int, pes_mmtipork varchar(1), pes_mmanno int, pes_mmserie varchar(3), pes_mmnum int,
  pes_mmriga int, pes_paprogr int, pes_olprogr int, pes_elabor varchar(1));

CREATE TABLE ttproesec (instid int, codditt varchar(12), pes_commeca int, pes_esecid int, pes_taskid int, pes_qtaesec decimal(18,6),
  pes_workesec decimal(18,6), pes_salcon varchar(1), pes_pctworkcomp decimal(18,6), pes_diffwork decimal(18,6), pes_remworkdop decimal(18,6),
  pes_diffqta decimal(18,6), pes_remqtadop decimal(18,6), pes_costesec decimal(18,6), pes_data datetime, pes_diffcost decimal(18,6),
  pes_remcostdop decimal(18,6), pes_note varchar(255), pes_opnome varchar(20), pes_segno int, pes_tipork varchar(1), pes_ortipork varchar(1),
  pes_oranno int, pes_orserie varchar(3), pes_ornum int, pes_orriga int, pes_mmtipork varchar(1), pes_mmanno int, pes_mmserie varchar(3),
  pes_mmnum int, pes_mmriga int, pes_paprogr int, pes_olprogr int, pes_elabor varchar(1));
