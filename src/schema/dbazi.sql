-- Company database (DBAZI): the tables and columns that the jobs use, in their plainest form.

CREATE TABLE ordertbl (ot_nometab varchar(30), ot_perditta varchar(1), ot_instid int);

CREATE TABLE tabnuma (codditt varchar(12), tb_numtipo varchar(2), tb_numserie varchar(3), tb_numcodl int, tb_numprog int, tb_numprog2 int,
  tb_numdata datetime, tb_numdata2 datetime, tb_numflag varchar(1), tb_numflag2 varchar(1), tb_numval decimal(18,6), tb_numval2 decimal(18,6));

CREATE TABLE tabnumg (tb_numtipog varchar(2), tb_numserieg varchar(3), tb_numcodlg int, tb_numprogg int);

-- G
CREATE TABLE tasks (codditt varchar(12), tsk_commeca int, tsk_taskid int, tsk_codcapi varchar(20),
  tsk_descapi varchar(100), tsk_codtarg varchar(20), tsk_destarg varchar(100), tsk_codctap varchar(20),
  tsk_desctap varchar(100), tsk_codctas varchar(20), tsk_descr varchar(100), tsk_posiz int, tsk_livello int,
  tsk_uidpadre int, tsk_summary varchar(1), tsk_prevgrup varchar(1), tsk_progdate varchar(1), tsk_startdate datetime,
  tsk_finishdate datetime, tsk_actstart datetime, tsk_actfinish datetime, tsk_basestart datetime,
  tsk_basefinish datetime, tsk_ultagg datetime, tsk_datins datetime, tsk_opnomeo varchar(20), tsk_opnome varchar(20),
  tsk_deadline datetime, tsk_basecostun decimal(18,6), tsk_baseprzun decimal(18,6), tsk_baseprz decimal(18,6),
  tsk_work decimal(18,6), tsk_actwork decimal(18,6), tsk_basework decimal(18,6), tsk_remwork decimal(18,6),
  tsk_qta decimal(18,6), tsk_actqta decimal(18,6), tsk_baseqta decimal(18,6), tsk_remqta decimal(18,6),
  tsk_flevas varchar(1), tsk_cost decimal(18,6), tsk_actcost decimal(18,6), tsk_basecost decimal(18,6),
  tsk_remcost decimal(18,6), tsk_pctworkcomp decimal(18,6), tsk_prevnum int, tsk_prevrev int, tsk_varid int,
  tsk_progprev int, tsk_codforn int, tsk_codinca int, tsk_coddestin int, tsk_success varchar(20),
  tsk_relsucc varchar(20), tsk_codttas varchar(20), tsk_codart varchar(50), tsk_codlavo int, tsk_contoca int,
  tsk_codcent varchar(20), tsk_codcena varchar(20), tsk_darave varchar(1), tsk_codcfam varchar(20),
  tsk_escompca varchar(20), tsk_ump varchar(20), tsk_umwork varchar(20), tsk_datini datetime, tsk_datfin datetime,
  tsk_data1 datetime, tsk_data2 datetime, tsk_data3 datetime, tsk_data4 datetime, tsk_data5 datetime,
  tsk_stato varchar(20), tsk_note1 varchar(255), tsk_note2 varchar(255), tsk_offcost decimal(18,6),
  tsk_ordcost decimal(18,6), tsk_offflevas varchar(1), tsk_ordflevas varchar(1), tsk_offremcost decimal(18,6),
  tsk_ordremcost decimal(18,6), tsk_tipotask varchar(1), tsk_gestcost varchar(1), tsk_sulcant varchar(20),
  tsk_rdaem varchar(20), tsk_genrda varchar(20), tsk_ricprev varchar(20), tsk_percpz decimal(18,6),
  tsk_percpr decimal(18,6), tsk_impbase decimal(18,6), tsk_rilasciato varchar(1), tsk_codrumod varchar(20),
  tsk_codvcl varchar(20), tsk_perqta decimal(18,6), tsk_posiz0 int, tsk_uid0 int, tsk_posiz1 int, tsk_uid1 int,
  tsk_posiz2 int, tsk_uid2 int, tsk_posiz3 int, tsk_uid3 int, tsk_nlayout int, tsk_diffwork decimal(18,6),
  tsk_diffqta decimal(18,6), tsk_diffcost decimal(18,6), tsk_ordcostprg decimal(18,6), tsk_orddiffcost decimal(18,6),
  tsk_offcostprg decimal(18,6), tsk_offdiffcost decimal(18,6), tsk_totcost decimal(18,6),
  tsk_totdiffcost decimal(18,6), tsk_ordqta decimal(18,6), tsk_ordqtaprg decimal(18,6), tsk_orddiffqta decimal(18,6),
  tsk_ordremqta decimal(18,6), tsk_ordwork decimal(18,6), tsk_ordworkprg decimal(18,6),
  tsk_orddiffwork decimal(18,6), tsk_ordremwork decimal(18,6), tsk_totqta decimal(18,6),
  tsk_totdiffqta decimal(18,6), tsk_totwork decimal(18,6), tsk_totdiffwork decimal(18,6), tsk_offqta decimal(18,6),
  tsk_offqtaprg decimal(18,6), tsk_offdiffqta decimal(18,6), tsk_offremqta decimal(18,6), tsk_offwork decimal(18,6),
  tsk_offworkprg decimal(18,6), tsk_offdiffwork decimal(18,6), tsk_offremwork decimal(18,6), tsk_ricdur varchar(20),
  tsk_dur decimal(18,6), tsk_actdur decimal(18,6), tsk_remdur decimal(18,6), tsk_basedur decimal(18,6),
  tsk_diffdur decimal(18,6), tsk_nfigli int, tsk_pctordcomp decimal(18,6), tsk_totactcost decimal(18,6),
  tsk_totremcost decimal(18,6));

CREATE TABLE tttasks (codditt varchar(12), instid int, tsk_commeca int, tsk_taskid int, tsk_codcapi varchar(20),
  tsk_descapi varchar(100), tsk_codtarg varchar(20), tsk_destarg varchar(100), tsk_codctap varchar(20),
  tsk_desctap varchar(100), tsk_codctas varchar(20), tsk_descr varchar(100), tsk_posiz int, tsk_livello int,
  tsk_uidpadre int, tsk_summary varchar(1), tsk_prevgrup varchar(1), tsk_progdate varchar(1), tsk_startdate datetime,
  tsk_finishdate datetime, tsk_actstart datetime, tsk_actfinish datetime, tsk_basestart datetime,
  tsk_basefinish datetime, tsk_ultagg datetime, tsk_datins datetime, tsk_opnomeo varchar(20), tsk_opnome varchar(20),
  tsk_deadline datetime, tsk_basecostun decimal(18,6), tsk_baseprzun decimal(18,6), tsk_baseprz decimal(18,6),
  tsk_work decimal(18,6), tsk_actwork decimal(18,6), tsk_basework decimal(18,6), tsk_remwork decimal(18,6),
  tsk_qta decimal(18,6), tsk_actqta decimal(18,6), tsk_baseqta decimal(18,6), tsk_remqta decimal(18,6),
  tsk_flevas varchar(1), tsk_cost decimal(18,6), tsk_actcost decimal(18,6), tsk_basecost decimal(18,6),
  tsk_remcost decimal(18,6), tsk_pctworkcomp decimal(18,6), tsk_prevnum int, tsk_prevrev int, tsk_varid int,
  tsk_progprev int, tsk_codforn int, tsk_codinca int, tsk_coddestin int, tsk_success varchar(20),
  tsk_relsucc varchar(20), tsk_codttas varchar(20), tsk_codart varchar(50), tsk_codlavo int, tsk_contoca int,
  tsk_codcent varchar(20), tsk_codcena varchar(20), tsk_darave varchar(1), tsk_codcfam varchar(20),
  tsk_escompca varchar(20), tsk_ump varchar(20), tsk_umwork varchar(20), tsk_datini datetime, tsk_datfin datetime,
  tsk_data1 datetime, tsk_data2 datetime, tsk_data3 datetime, tsk_data4 datetime, tsk_data5 datetime,
  tsk_stato varchar(20), tsk_note1 varchar(255), tsk_note2 varchar(255), tsk_offcost decimal(18,6),
  tsk_ordcost decimal(18,6), tsk_offflevas varchar(1), tsk_ordflevas varchar(1), tsk_offremcost decimal(18,6),
  tsk_ordremcost decimal(18,6), tsk_tipotask varchar(1), tsk_gestcost varchar(1), tsk_sulcant varchar(20),
  tsk_rdaem varchar(20), tsk_genrda varchar(20), tsk_ricprev varchar(20), tsk_percpz decimal(18,6),
  tsk_percpr decimal(18,6), tsk_impbase decimal(18,6), tsk_rilasciato varchar(1), tsk_codrumod varchar(20),
  tsk_codvcl varchar(20), tsk_perqta decimal(18,6), tsk_posiz0 int, tsk_uid0 int, tsk_posiz1 int, tsk_uid1 int,
  tsk_posiz2 int, tsk_uid2 int, tsk_posiz3 int, tsk_uid3 int, tsk_nlayout int, tsk_diffwork decimal(18,6),
  tsk_diffqta decimal(18,6), tsk_diffcost decimal(18,6), tsk_ordcostprg decimal(18,6), tsk_orddiffcost decimal(18,6),
  tsk_offcostprg decimal(18,6), tsk_offdiffcost decimal(18,6), tsk_totcost decimal(18,6),
  tsk_totdiffcost decimal(18,6), tsk_ordqta decimal(18,6), tsk_ordqtaprg decimal(18,6), tsk_orddiffqta decimal(18,6),
  tsk_ordremqta decimal(18,6), tsk_ordwork decimal(18,6), tsk_ordworkprg decimal(18,6),
  tsk_orddiffwork decimal(18,6), tsk_ordremwork decimal(18,6), tsk_totqta decimal(18,6),
  tsk_totdiffqta decimal(18,6), tsk_totwork decimal(18,6), tsk_totdiffwork decimal(18,6), tsk_offqta decimal(18,6),
  tsk_offqtaprg decimal(18,6), tsk_offdiffqta decimal(18,6), tsk_offremqta decimal(18,6), tsk_offwork decimal(18,6),
  tsk_offworkprg decimal(18,6), tsk_offdiffwork decimal(18,6), tsk_offremwork decimal(18,6), tsk_ricdur varchar(20),
  tsk_dur decimal(18,6), tsk_actdur decimal(18,6), tsk_remdur decimal(18,6), tsk_basedur decimal(18,6),
  tsk_diffdur decimal(18,6), tsk_nfigli int, tsk_pctordcomp decimal(18,6), tsk_totactcost decimal(18,6),
  tsk_totremcost decimal(18,6));

CREATE TABLE proeseb (codditt varchar(12), pes_commeca int, pes_esecid int, pes_taskid int,
  pes_qtaesec decimal(18,6), pes_workesec decimal(18,6), pes_salcon varchar(1), pes_pctworkcomp decimal(18,6),
  pes_diffwork decimal(18,6), pes_remworkdop decimal(18,6), pes_diffqta decimal(18,6), pes_remqtadop decimal(18,6),
  pes_costesec decimal(18,6), pes_data datetime, pes_diffcost decimal(18,6), pes_remcostdop decimal(18,6),
  pes_note varchar(255), pes_opnome varchar(20), pes_segno smallint, pes_tipork varchar(1), pes_ortipork varchar(1),
  pes_oranno smallint, pes_orserie varchar(3), pes_ornum int, pes_orriga int, pes_mmtipork varchar(1),
  pes_mmanno smallint, pes_mmserie varchar(3), pes_mmnum int, pes_mmriga int, pes_paprogr int, pes_olprogr int,
  pes_elabor varchar(1));

CREATE TABLE ttproesec (codditt varchar(12), instid int, pes_commeca int, pes_esecid int, pes_taskid int,
  pes_qtaesec decimal(18,6), pes_workesec decimal(18,6), pes_salcon varchar(1), pes_pctworkcomp decimal(18,6),
  pes_diffwork decimal(18,6), pes_remworkdop decimal(18,6), pes_diffqta decimal(18,6), pes_remqtadop decimal(18,6),
  pes_costesec decimal(18,6), pes_data datetime, pes_diffcost decimal(18,6), pes_remcostdop decimal(18,6),
  pes_note varchar(255), pes_opnome varchar(20), pes_segno smallint, pes_tipork varchar(1), pes_ortipork varchar(1),
  pes_oranno smallint, pes_orserie varchar(3), pes_ornum int, pes_orriga int, pes_mmtipork varchar(1),
  pes_mmanno smallint, pes_mmserie varchar(3), pes_mmnum int, pes_mmriga int, pes_paprogr int, pes_olprogr int);

CREATE TABLE priana (codditt varchar(12), pa_progr int, pa_commeca int, pa_pmtaskid int, pa_numreg int,
  pa_datreg datetime, pa_darave varchar(1), pa_origine varchar(1), pa_quantda decimal(18,6),
  pa_importoda decimal(18,6), pa_pmqtadis decimal(18,6), pa_pmvaldis decimal(18,6), pa_pmsalcon varchar(1),
  pa_note varchar(255));

CREATE TABLE ttprianax (codditt varchar(12), instid int, pa_progr int, pa_commeca int, pa_pmtaskid int,
  pa_numreg int, pa_datreg datetime, pa_darave varchar(1), pa_origine varchar(1), pa_quantda decimal(18,6),
  pa_importoda decimal(18,6), pa_pmqtadis decimal(18,6), pa_pmvaldis decimal(18,6), pa_pmsalcon varchar(1),
  pa_note varchar(255));

CREATE TABLE priana2 (codditt varchar(12), pa2_progr int, pa2_commeca int, pa2_idwbs int, pa2_numreg int,
  pa2_datreg datetime, pa2_darave varchar(1), pa2_origine varchar(1), pa2_quantda decimal(18,6),
  pa2_importoda decimal(18,6), pa2_pmqtadis decimal(18,6), pa2_pmvaldis decimal(18,6), pa2_pmsalcon varchar(1),
  pa2_note varchar(255));

CREATE TABLE movmag (codditt varchar(12), mm_tipork varchar(1), mm_anno smallint, mm_serie varchar(3), mm_numdoc int,
  mm_riga int, mm_commeca int, mm_pmtaskid int, mm_causale int, mm_darave varchar(1), mm_quant decimal(18,6),
  mm_valore decimal(18,6), mm_pmqtadis decimal(18,6), mm_pmvaldis decimal(18,6), mm_pmsalcon varchar(1),
  mm_note varchar(255));

CREATE TABLE movord (codditt varchar(12), mo_tipork varchar(1), mo_anno smallint, mo_serie varchar(3), mo_numord int,
  mo_riga int, mo_commeca int, mo_pmtaskid int, mo_darave varchar(1), mo_quant decimal(18,6),
  mo_valoremm decimal(18,6), mo_pmqtadis decimal(18,6), mo_pmvaldis decimal(18,6), mo_pmsalcon varchar(1),
  mo_note varchar(255));

CREATE TABLE lavcent (codditt varchar(12), lce_tipork varchar(1), lce_anno smallint, lce_serie varchar(3),
  lce_numdoc int, lce_riga int, lce_rigaa int, lce_commeca int, lce_pmtaskid int, lce_tempese decimal(18,6),
  lce_qtaes decimal(18,6), lce_valore decimal(18,6), lce_pmqtadis decimal(18,6), lce_pmqtadisq decimal(18,6),
  lce_pmvaldis decimal(18,6), lce_pmsalcon varchar(1), lce_note varchar(255));

CREATE TABLE tabcaum (tb_codcaum int, tb_testci varchar(1));

CREATE TABLE analotti (codditt varchar(12), alo_lotto int, alo_codart varchar(50), alo_lottox varchar(50));

CREATE TABLE scaden (codditt varchar(12), sc_conto int, sc_datdoc datetime, sc_datsca datetime, sc_dtprevip datetime,
  sc_darave varchar(1), sc_codstpg int, sc_integr varchar(1), sc_fldatprbl varchar(1), sc_flsaldato varchar(1));

CREATE TABLE scadenec (codditt varchar(12), sc_conto int, sc_datdoc datetime, sc_datsca datetime,
  sc_dtprevip datetime, sc_darave varchar(1), sc_codstpg int, sc_integr varchar(1), sc_fldatprbl varchar(1),
  sc_flsaldato varchar(1));

CREATE TABLE anagra (codditt varchar(12), an_conto int, an_codanag int, an_trating varchar(3));

CREATE TABLE clistpg (codditt varchar(12), cts_conto int, cts_codstpg int, cts_ggritmed int);

CREATE TABLE tabrtst (codditt varchar(12), tb_codstpg int, tb_trating varchar(3), tb_ggritmed int, tb_ggritmedpag int);

CREATE TABLE tabstpg (tb_codstpg int, tb_ggmedinc int, tb_ggmedpag int);
