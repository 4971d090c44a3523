-- Company database (DBAZI): the tables and columns that the jobs use, in their plainest form.

CREATE TABLE ordertbl (ot_nometab varchar(30), ot_perditta varchar(1), ot_instid int);

CREATE TABLE tabnuma (codditt varchar(12), tb_numtipo varchar(2), tb_numserie varchar(3), tb_numcodl int,
  tb_numprog int, tb_numprog2 int, tb_numdata datetime, tb_numdata2 datetime, tb_numflag varchar(1),
  tb_numflag2 varchar(1), tb_numval decimal(18,6), tb_numval2 decimal(18,6));

CREATE TABLE tabnumg (tb_numtipog varchar(2), tb_numserieg varchar(3), tb_numcodlg int, tb_numprogg int);

CREATE TABLE scaden (codditt varchar(12), sc_conto int, sc_datdoc datetime, sc_datsca datetime, sc_dtprevip datetime,
  sc_darave varchar(1), sc_codstpg int, sc_integr varchar(1), sc_fldatprbl varchar(1), sc_flsaldato varchar(1));

CREATE TABLE prinot (codditt varchar(12), pn_conto int, pn_datreg datetime, pn_numreg int, pn_riga int, pn_contocf int,
  pn_codiva int, pn_causale int, pn_csriga int, pn_dianno smallint, pn_dinumero int);

CREATE TABLE keymag (codditt varchar(12), km_conto int, km_tipork varchar(1), km_anno int, km_serie varchar(3),
  km_numdoc int, km_riga int, km_causale int, km_magaz int);

CREATE TABLE keyord (codditt varchar(12), ko_conto int);

CREATE TABLE keyprb (codditt varchar(12), km_conto int);

CREATE TABLE commess (codditt varchar(12), co_conto int);

CREATE TABLE statven (codditt varchar(12), sv_conto int, sv_codart varchar(50));

CREATE TABLE testrdo (codditt varchar(12), to_conto int);

CREATE TABLE ordlist (codditt varchar(12), ol_conto int, ol_codart varchar(50), ol_commeca int);

CREATE TABLE budvend (codditt varchar(12), bvd_conto int, bvd_codart varchar(50));

CREATE TABLE intrac (codditt varchar(12), ik_conto int);

CREATE TABLE nnchiam (codditt varchar(12), op_codchia int, op_conto int, op_coddest int, op_codtchi smallint,
  op_codart varchar(50), op_oggetto varchar(100));

CREATE TABLE testoff (codditt varchar(12), td_tipork varchar(1), td_conto int, td_codlead int, td_coddest int,
  td_coddest2 int);

CREATE TABLE leads (codditt varchar(12), le_codlead int, le_conto int, le_coddest int, le_opinc int,
  le_descr1 varchar(50), le_descr2 varchar(30), le_indir varchar(50), le_cap varchar(10), le_citta varchar(50),
  le_prov varchar(2), le_codfis varchar(20), le_pariva varchar(20), le_telef varchar(20), le_faxtlx varchar(20),
  le_note varchar(255), le_stato varchar(3), le_note2 varchar(255), le_email varchar(100), le_website varchar(100),
  le_usaem varchar(1), le_codling smallint, le_webuid varchar(50), le_webpwd varchar(50), le_siglaric varchar(10),
  le_cell varchar(20), le_titolo varchar(20), le_latitud float, le_longitud float, le_ultagg datetime,
  le_servdtua datetime, le_opnome varchar(20));

CREATE TABLE nnmatric (codditt varchar(12), rl_conto int);

CREATE TABLE nncontra (codditt varchar(12), nnc_conto int);

CREATE TABLE reoffconf (codditt varchar(12));

CREATE TABLE movdis (codditt varchar(12), md_codfigli varchar(50));

CREATE TABLE movoff (codditt varchar(12), mo_codart varchar(50));

CREATE TABLE movord (codditt varchar(12), mo_tipork varchar(1), mo_anno smallint, mo_serie varchar(3), mo_numord int,
  mo_codart varchar(50), mo_commeca int, mo_oatipo varchar(1), mo_oaanno smallint, mo_oaserie varchar(3), mo_oanum int,
  mo_oqtipo varchar(1), mo_oqanno smallint, mo_oqserie varchar(3), mo_oqnum int, mo_oqvers int, mo_riga int,
  mo_descr varchar(40), mo_fase smallint, mo_magaz smallint, mo_quant decimal(18,6), mo_quaeva decimal(18,6),
  mo_flevas varchar(1), mo_netpid varchar(50), mo_netpstatus varchar(3), mo_datcons datetime, mo_dtpianini datetime,
  mo_dtpianfin datetime, mo_dtrichini datetime, mo_dtrichfin datetime, mo_tiporkor varchar(1), mo_annoor smallint,
  mo_serieor varchar(3), mo_numordor int, mo_rigaor int, mo_pmtaskid int, mo_darave varchar(1),
  mo_valoremm decimal(18,6), mo_pmqtadis decimal(18,6), mo_pmvaldis decimal(18,6), mo_pmsalcon varchar(1),
  mo_note varchar(255));

CREATE TABLE movmag (codditt varchar(12), mm_tipork varchar(1), mm_anno smallint, mm_serie varchar(3), mm_numdoc int,
  mm_codart varchar(50), mm_commeca int, mm_ortipo varchar(1), mm_oranno smallint, mm_orserie varchar(3), mm_ornum int,
  mm_nptipo varchar(1), mm_npanno smallint, mm_npserie varchar(3), mm_npnum int, mm_riga int, mm_orriga int,
  mm_causale int, mm_magaz int, mm_magaz2 int, mm_controp int, mm_contocontr int, mm_quant decimal(18,6),
  mm_valore decimal(18,6), mm_unmis varchar(3), mm_codcena int, mm_codcfam varchar(6), mm_subcommeca varchar(20),
  mm_pmtaskid int, mm_coddivi int, mm_datini datetime, mm_datfin datetime, mm_fase int, mm_ultagg datetime,
  mm_prtipo varchar(1), mm_pranno int, mm_prserie varchar(3), mm_prnum int, mm_prriga int, mm_darave varchar(1),
  mm_pmqtadis decimal(18,6), mm_pmvaldis decimal(18,6), mm_pmsalcon varchar(1), mm_note varchar(255));

CREATE TABLE movprb (codditt varchar(12), mm_tipork varchar(1), mm_anno smallint, mm_serie varchar(3), mm_numdoc int,
  mm_codart varchar(50), mm_commeca int, mm_ortipo varchar(1), mm_oranno smallint, mm_orserie varchar(3), mm_ornum int);

CREATE TABLE listprod (codditt varchar(12), lp_codart varchar(50), lp_commeca int);

CREATE TABLE tasks (codditt varchar(12), tsk_codart varchar(50), tsk_commeca int, tsk_prevnum int,
  tsk_prevrev smallint, tsk_varid smallint, tsk_taskid int, tsk_uidpadre int, tsk_livello smallint, tsk_uid0 int,
  tsk_uid1 int, tsk_uid2 int, tsk_uid3 int, tsk_posiz0 int, tsk_posiz1 int, tsk_posiz2 int, tsk_posiz3 int,
  tsk_summary varchar(1), tsk_ricprev varchar(20), tsk_prevgrup varchar(1), tsk_darave varchar(1),
  tsk_gestcost varchar(1), tsk_flevas varchar(1), tsk_ordflevas varchar(1), tsk_rilasciato varchar(1),
  tsk_basecost decimal(18,6), tsk_baseprz decimal(18,6), tsk_impbase decimal(18,6), tsk_percpz decimal(18,6),
  tsk_percpr decimal(18,6), tsk_actcost decimal(18,6), tsk_remcost decimal(18,6), tsk_cost decimal(18,6),
  tsk_diffcost decimal(18,6), tsk_totactcost decimal(18,6), tsk_totremcost decimal(18,6), tsk_totcost decimal(18,6),
  tsk_totdiffcost decimal(18,6), tsk_baseqta decimal(18,6), tsk_basework decimal(18,6), tsk_tipotask varchar(1),
  tsk_codcapi varchar(20), tsk_descapi varchar(100), tsk_codtarg varchar(20), tsk_destarg varchar(100),
  tsk_codctap varchar(20), tsk_desctap varchar(100), tsk_codctas varchar(20), tsk_descr varchar(100), tsk_posiz int,
  tsk_progdate varchar(1), tsk_startdate datetime, tsk_finishdate datetime, tsk_actstart datetime,
  tsk_actfinish datetime, tsk_basestart datetime, tsk_basefinish datetime, tsk_ultagg datetime, tsk_datins datetime,
  tsk_opnomeo varchar(20), tsk_opnome varchar(20), tsk_deadline datetime, tsk_basecostun decimal(18,6),
  tsk_baseprzun decimal(18,6), tsk_work decimal(18,6), tsk_actwork decimal(18,6), tsk_remwork decimal(18,6),
  tsk_qta decimal(18,6), tsk_actqta decimal(18,6), tsk_remqta decimal(18,6), tsk_pctworkcomp decimal(18,6),
  tsk_progprev int, tsk_codforn int, tsk_codinca int, tsk_coddestin int, tsk_success varchar(20),
  tsk_relsucc varchar(20), tsk_codttas varchar(20), tsk_codlavo int, tsk_contoca int, tsk_codcent varchar(20),
  tsk_codcena varchar(20), tsk_codcfam varchar(20), tsk_escompca varchar(20), tsk_ump varchar(20),
  tsk_umwork varchar(20), tsk_datini datetime, tsk_datfin datetime, tsk_data1 datetime, tsk_data2 datetime,
  tsk_data3 datetime, tsk_data4 datetime, tsk_data5 datetime, tsk_stato varchar(20), tsk_note1 varchar(255),
  tsk_note2 varchar(255), tsk_offcost decimal(18,6), tsk_ordcost decimal(18,6), tsk_offflevas varchar(1),
  tsk_offremcost decimal(18,6), tsk_ordremcost decimal(18,6), tsk_sulcant varchar(20), tsk_rdaem varchar(20),
  tsk_genrda varchar(20), tsk_codrumod varchar(20), tsk_codvcl varchar(20), tsk_perqta decimal(18,6), tsk_nlayout int,
  tsk_diffwork decimal(18,6), tsk_diffqta decimal(18,6), tsk_ordcostprg decimal(18,6), tsk_orddiffcost decimal(18,6),
  tsk_offcostprg decimal(18,6), tsk_offdiffcost decimal(18,6), tsk_ordqta decimal(18,6), tsk_ordqtaprg decimal(18,6),
  tsk_orddiffqta decimal(18,6), tsk_ordremqta decimal(18,6), tsk_ordwork decimal(18,6), tsk_ordworkprg decimal(18,6),
  tsk_orddiffwork decimal(18,6), tsk_ordremwork decimal(18,6), tsk_totqta decimal(18,6), tsk_totdiffqta decimal(18,6),
  tsk_totwork decimal(18,6), tsk_totdiffwork decimal(18,6), tsk_offqta decimal(18,6), tsk_offqtaprg decimal(18,6),
  tsk_offdiffqta decimal(18,6), tsk_offremqta decimal(18,6), tsk_offwork decimal(18,6), tsk_offworkprg decimal(18,6),
  tsk_offdiffwork decimal(18,6), tsk_offremwork decimal(18,6), tsk_ricdur varchar(20), tsk_dur decimal(18,6),
  tsk_actdur decimal(18,6), tsk_remdur decimal(18,6), tsk_basedur decimal(18,6), tsk_diffdur decimal(18,6),
  tsk_nfigli int, tsk_pctordcomp decimal(18,6));

CREATE TABLE budgetd (codditt varchar(12), bud_codart varchar(50));

CREATE TABLE rappnc (codditt varchar(12), nc_codart varchar(50));

CREATE TABLE artdefx (codditt varchar(12), adx_codart varchar(50));

CREATE TABLE nnmatrics (codditt varchar(12), rl_codart varchar(50), rl_conto int, rl_coddest int);

CREATE TABLE priana (codditt varchar(12), pa_commeca int, pa_progr int, pa_pmtaskid int, pa_numreg int,
  pa_datreg datetime, pa_darave varchar(1), pa_origine varchar(1), pa_quantda decimal(18,6),
  pa_importoda decimal(18,6), pa_pmqtadis decimal(18,6), pa_pmvaldis decimal(18,6), pa_pmsalcon varchar(1),
  pa_note varchar(255));

CREATE TABLE lotcdef (codditt varchar(12), ld_codart varchar(50), ld_commeca int);

CREATE TABLE prevent (codditt varchar(12), pre_commeca int, pre_prevnum int, pre_prevrev smallint, pre_varid smallint,
  pre_intest varchar(1), pre_stato varchar(1), pre_przconc decimal(18,6), pre_costotot decimal(18,6),
  pre_prztot decimal(18,6), pre_ricar decimal(18,6), pre_actcost decimal(18,6), pre_remcost decimal(18,6),
  pre_cost decimal(18,6), pre_diffcost decimal(18,6), pre_totactcost decimal(18,6), pre_totremcost decimal(18,6),
  pre_totcost decimal(18,6), pre_totdiffcost decimal(18,6), pre_basecostind decimal(18,6),
  pre_actcostind decimal(18,6), pre_costind decimal(18,6), pre_basefattdef decimal(18,6), pre_actfattdef decimal(18,6),
  pre_remfattdef decimal(18,6), pre_difffattdef decimal(18,6), pre_basefattacc decimal(18,6),
  pre_actfattacc decimal(18,6), pre_remfattacc decimal(18,6), pre_difffattacc decimal(18,6));

CREATE TABLE comop (codditt varchar(12), cop_commeca int);

CREATE TABLE anagra (codditt varchar(12), an_conto int, an_descr1 varchar(50), an_tipo varchar(1),
  an_descr2 varchar(50), an_pariva varchar(20), an_codfis varchar(20), an_codanag int, an_codmast int,
  an_codpcon varchar(20), an_cksegno varchar(1), an_funzion int, an_opzgest varchar(20), an_ultagg datetime,
  an_opnome varchar(20), an_indir varchar(50), an_cap varchar(10), an_citta varchar(50), an_prov varchar(2),
  an_stato varchar(3), an_telef varchar(20), an_faxtlx varchar(20), an_valuta smallint, an_codling smallint,
  an_destin int, an_destpag int, an_note varchar(255), an_note2 varchar(255), an_email varchar(100),
  an_website varchar(100), an_usaem varchar(1), an_webuid varchar(50), an_webpwd varchar(50), an_sesso varchar(1),
  an_datnasc datetime, an_citnasc varchar(50), an_pronasc varchar(2), an_stanasc varchar(3), an_codfisest varchar(30),
  an_cell varchar(20), an_titolo varchar(20), an_persfg varchar(1), an_profes varchar(50), an_condom varchar(1),
  an_tpsogiva varchar(1), an_codcomu varchar(10), an_destcorr int, an_destsedel int, an_destdomf int, an_destresan int,
  an_siglaric varchar(10), an_cognome varchar(50), an_nome varchar(50), an_codcomn varchar(10), an_nazion1 varchar(3),
  an_nazion2 varchar(3), an_statofed varchar(50), an_soggresi varchar(1), an_omocodice varchar(1),
  an_estcodiso varchar(3), an_estpariva varchar(30), an_codrtac varchar(20), an_latitud float, an_longitud float,
  an_voceirap int, an_varirap int, an_pervari decimal(18,6), an_indirap varchar(1), an_indiidd varchar(1),
  an_indiiddsit varchar(1), an_azcom varchar(1), an_ricmimp decimal(18,6), an_ricmpro decimal(18,6),
  an_stseimp varchar(1), an_stsepro varchar(1), an_numdic varchar(20), an_numdicp varchar(20), an_flci varchar(1),
  an_agcontrop int, an_trating varchar(3));

CREATE TABLE destdiv (codditt varchar(12), dd_conto int, dd_coddest int, dd_nomdest varchar(50), dd_codlead int,
  dd_codzona int, dd_agente int, dd_agente2 int, dd_vett int, dd_vett2 int, dd_nomdest2 varchar(50),
  dd_inddest varchar(50), dd_capdest varchar(10), dd_locdest varchar(50), dd_prodest varchar(2), dd_turno varchar(50),
  dd_telef varchar(20), dd_codfis varchar(20), dd_pariva varchar(20), dd_faxtlx varchar(20), dd_email varchar(100),
  dd_usaem varchar(1), dd_stato varchar(3), dd_codcomu varchar(10), dd_codfisest varchar(30), dd_statofed varchar(50),
  dd_latitud float, dd_longitud float);

CREATE TABLE mpallet (codditt varchar(12), mp_idpall int, mp_conto int, mp_coddest int);

CREATE TABLE nncontras (codditt varchar(12), nnc_numcontr int, nnc_conto int, nnc_coddest int);

CREATE TABLE nnprepag (codditt varchar(12), nnp_numprep int, nnp_conto int, nnp_coddest int);

CREATE TABLE organig (codditt varchar(12), og_progr int, og_conto int, og_coddest int, og_codlead int,
  og_codruaz varchar(10), og_servdeleted varchar(1), og_old varchar(1), og_dtfine datetime, og_tipork varchar(1),
  og_coperat varchar(20), og_email varchar(100), og_codcope smallint);

CREATE TABLE orgaruoli (codditt varchar(12), og_progr int, og_codruaz varchar(10));

CREATE TABLE tabmaga (codditt varchar(12), tb_codmaga int, tb_magconto int, tb_coddest int, tb_desmaga varchar(30),
  tb_magass int, tb_codstab int, tb_flclavo varchar(1));

CREATE TABLE testmag (codditt varchar(12), tm_tipork varchar(1), tm_anno smallint, tm_serie varchar(3), tm_numdoc int,
  tm_conto int, tm_coddest int, tm_coddest2 int, tm_flfatt varchar(1), tm_flcont varchar(1), tm_tiporkfat varchar(1),
  tm_annfat smallint, tm_alffat varchar(3), tm_numfat int, tm_datdoc datetime, tm_codcli int, tm_magimp int,
  tm_magaz int, tm_tipobf int, tm_speacc decimal(18,6), tm_speinc decimal(18,6), tm_speimb decimal(18,6),
  tm_bolli decimal(18,6), tm_codcena int, tm_codcfam varchar(6), tm_commeca int, tm_subcommeca varchar(20),
  tm_coddivi int, tm_ultagg datetime);

CREATE TABLE testprb (codditt varchar(12), tm_tipork varchar(1), tm_conto int, tm_coddest int, tm_coddest2 int);

CREATE TABLE testord (codditt varchar(12), td_tipork varchar(1), td_anno smallint, td_serie varchar(3), td_numord int,
  td_conto int, td_coddest int, td_coddest2 int, td_retail varchar(1), td_datord datetime);

CREATE TABLE testpac (codditt varchar(12), tp_anno smallint, tp_conto int, tp_coddest int, tp_coddest2 int);

CREATE TABLE artico (codditt varchar(12), ar_codart varchar(50), ar_codroot varchar(50), ar_unmis varchar(3),
  ar_unmis2 varchar(3), ar_confez2 varchar(3), ar_um4 varchar(3), ar_descr varchar(100), ar_sotgru int);

CREATE TABLE testmags (codditt varchar(12), tms_tipork varchar(1), tms_anno smallint, tms_serie varchar(3),
  tms_numdoc int);

CREATE TABLE testords (codditt varchar(12), tds_tipork varchar(1), tds_anno smallint, tds_serie varchar(3),
  tds_numdoc int);

CREATE TABLE testmagc (codditt varchar(12), tm_tipork varchar(1), tm_anno smallint, tm_serie varchar(3), tm_numdoc int,
  tm_retail varchar(1), tm_dianno smallint, tm_dinumero int);

CREATE TABLE tabumis (codditt varchar(12), tb_codumis varchar(3));

CREATE TABLE tabesco (codditt varchar(12), tb_codesco int, tb_dtineser datetime, tb_dtfieser datetime,
  tb_gestcadp varchar(1));

CREATE TABLE release (rel_sw varchar(20), rel_maior int, rel_pers int);

CREATE TABLE ttkeys (codditt varchar(12), instid int, ke_codart varchar(50), ke_datreg datetime, ke_tipork varchar(1),
  ke_anno smallint, ke_serie varchar(3), ke_numdoc int, ke_vers int, ke_rigaa varchar(50), ke_progr int IDENTITY(1,1),
  ke_riga int, ke_lead int, ke_conto int, ke_coddest int, ke_tipo varchar(1), ke_olprogr int, ke_numrata int,
  ke_importo decimal(18,6));

CREATE TABLE tabtpbf (codditt varchar(12), tb_codtpbf int, tb_codcauc int, tb_codcacadd int);

CREATE TABLE tabcauc (tb_codcauc int, tb_tipmov varchar(1));

CREATE TABLE tabanaz (codditt varchar(12), tb_azcodpcon varchar(20), tb_escomp int, tb_azcodanag int,
  tb_azultagg datetime, tb_azopnome varchar(20), tb_struttura varchar(1), tb_azrags1 varchar(50),
  tb_azrags2 varchar(50), tb_azindir varchar(50), tb_azcap varchar(10), tb_azcitta varchar(50), tb_azprov varchar(2),
  tb_azstato varchar(3), tb_azcodf varchar(20), tb_azpiva varchar(20), tb_aztelef varchar(20), tb_azfaxtlx varchar(20),
  tb_azemail varchar(100), tb_azwebsite varchar(100), tb_azusaem varchar(1), tb_azwebuid varchar(50),
  tb_azwebpwd varchar(50), tb_sesso varchar(1), tb_datnasc datetime, tb_locnasc varchar(50), tb_pronasc varchar(2),
  tb_azstanasc varchar(3), tb_azcodfisest varchar(30), tb_azcell varchar(20), tb_aztitolo varchar(20),
  tb_azpersfg varchar(1), tb_azprofes varchar(50), tb_azcondom varchar(1), tb_azcodcomu varchar(10), tb_uldestcorr int,
  tb_uldestsedel int, tb_uldestdomf int, tb_uldestresan int, tb_azsiglaric varchar(10), tb_azcognome varchar(50),
  tb_aznome varchar(50), tb_azcodcomn varchar(10), tb_aznazion1 varchar(3), tb_aznazion2 varchar(3),
  tb_azstatofed varchar(50), tb_azsoggresi varchar(1), tb_azomocodice varchar(1), tb_azestcodiso varchar(3),
  tb_azestpariva varchar(30), tb_azcodrtac varchar(20), tb_latitud float, tb_longitud float);

CREATE TABLE attprevc (codditt varchar(12), ap_codattp int, ap_codlead int, ap_codchia int, ap_codtaco smallint,
  ap_opinc int, ap_opinc1 int, ap_opinc2 int, ap_opinc3 int, ap_opinc4 int, ap_opinc5 int, ap_opinc6 int,
  ap_opinc7 int, ap_opinc8 int, ap_oggetto varchar(100), ap_luogo varchar(50), ap_flevas varchar(1),
  ap_confermato varchar(1), ap_note varchar(255), ap_dataprev datetime, ap_oraprev varchar(5));

CREATE TABLE tabcove (codditt varchar(12), tb_codcove int, tb_descove varchar(30), tb_concove int, ts varbinary(8),
  tb_concova int, tb_concovag int, tb_concova2 int);

CREATE TABLE tabcovp (tb_codcovp int, tb_codpcon varchar(20), tb_descovp varchar(30), tb_concove int);

CREATE TABLE tabling (tb_codling varchar(3), tb_desling varchar(30));

CREATE TABLE tabstab (codditt varchar(12), tb_codstab int, tb_desstab varchar(30));

CREATE TABLE tabpaga (tb_codpaga int, tb_despaga varchar(30), tb_concassp int);

CREATE TABLE tabcovg (tb_codcovg int, tb_descovg varchar(30));

CREATE TABLE actlog (al_progr int IDENTITY(1,1), codditt varchar(12), al_nomogglog varchar(30), al_nomtab varchar(30),
  al_tipoogglog varchar(1), al_tabprim varchar(1), al_desogglog varchar(255), al_data datetime, al_opnome varchar(20),
  al_nomprog varchar(30), al_tipoop varchar(1), al_key varchar(255), al_dati varchar(4000), al_progrpadr int);

CREATE TABLE tabvalu (tb_codvalu smallint, tb_ue varchar(1), tb_cambmens varchar(1), tb_cambeuro float,
  tb_moltdiv varchar(1), tb_perqtav decimal(18,6), tb_ndec smallint);

CREATE TABLE cambi (wx_codvalu smallint, wx_dtvalid datetime, wx_cambio float);

CREATE TABLE tabciva (tb_codciva int, tb_aliq decimal(18,6), tb_tipiva varchar(1));

CREATE TABLE anagen (ag_codanag int, ag_descr1 varchar(50), ag_descr2 varchar(50), ag_codfis varchar(20),
  ag_pariva varchar(20), ag_indir varchar(50), ag_cap varchar(10), ag_citta varchar(50), ag_prov varchar(2),
  ag_stato varchar(3), ag_telef varchar(20), ag_faxtlx varchar(20), ag_valuta smallint, ag_codling smallint,
  ag_destin int, ag_destpag int, ag_note varchar(255), ag_note2 varchar(255), ag_email varchar(100),
  ag_website varchar(100), ag_usaem varchar(1), ag_webuid varchar(50), ag_webpwd varchar(50), ag_sesso varchar(1),
  ag_datnasc datetime, ag_citnasc varchar(50), ag_pronasc varchar(2), ag_stanasc varchar(3), ag_codfisest varchar(30),
  ag_cell varchar(20), ag_titolo varchar(20), ag_persfg varchar(1), ag_profes varchar(50), ag_condom varchar(1),
  ag_tpsogiva varchar(1), ag_codcomu varchar(10), ag_destcorr int, ag_destsedel int, ag_destdomf int, ag_destresan int,
  ag_siglaric varchar(10), ag_cognome varchar(50), ag_nome varchar(50), ag_codcomn varchar(10), ag_nazion1 varchar(3),
  ag_nazion2 varchar(3), ag_statofed varchar(50), ag_soggresi varchar(1), ag_omocodice varchar(1),
  ag_estcodiso varchar(3), ag_estpariva varchar(30), ag_codrtac varchar(20), ag_latitud float, ag_longitud float);

CREATE TABLE anasto (as_codanag int, as_datini datetime, as_datfin datetime);

CREATE TABLE destgen (dd_codanag int, dd_coddest int, dd_nomdest varchar(50), dd_nomdest2 varchar(50),
  dd_inddest varchar(50), dd_capdest varchar(10), dd_locdest varchar(50), dd_prodest varchar(2), dd_turno varchar(50),
  dd_telef varchar(20), dd_codfis varchar(20), dd_pariva varchar(20), dd_faxtlx varchar(20), dd_email varchar(100),
  dd_usaem varchar(1), dd_stato varchar(3), dd_codcomu varchar(10), dd_codfisest varchar(30), dd_statofed varchar(50),
  dd_latitud float, dd_longitud float);

CREATE TABLE anazul (codditt varchar(12), ul_coddest int, ul_nomdest varchar(50), ul_nomdest2 varchar(50),
  ul_inddest varchar(50), ul_capdest varchar(10), ul_locdest varchar(50), ul_prodest varchar(2), ul_turno varchar(50),
  ul_telef varchar(20), ul_codfis varchar(20), ul_pariva varchar(20), ul_faxtlx varchar(20), ul_email varchar(100),
  ul_usaem varchar(1), ul_stato varchar(3), ul_codcomu varchar(10), ul_codfisest varchar(30), ul_statofed varchar(50),
  ul_latitud float, ul_longitud float);

CREATE TABLE anaext (codditt varchar(12), ax_conto int, ax_coddest int, ax_codlead int, ax_tipork varchar(1),
  ax_codart varchar(50), ax_matric varchar(50), ax_ultagg datetime, ax_opnome varchar(20));

CREATE TABLE acclead (codditt varchar(12), opcr_codlead int, opcr_opnome varchar(20), opcr_crmmod varchar(1),
  opcr_crmvis varchar(1));

CREATE TABLE ttanconf (instid int, codditt varchar(12), an_codpcon varchar(20), an_pdcbase varchar(20), an_conto int,
  an_funzion int, an_voceirap int, an_varirap int, an_pervari decimal(18,6), an_indirap varchar(1),
  an_indiidd varchar(1), an_indiiddsit varchar(1), an_azcom varchar(1), an_ricmimp decimal(18,6),
  an_ricmpro decimal(18,6), an_stseimp varchar(1), an_stsepro varchar(1));

CREATE TABLE anagpc (pc_conto int, pc_codpcon varchar(20), pc_voceirap int, pc_varirap int, pc_pervari decimal(18,6),
  pc_indirap varchar(1), pc_indiidd varchar(1), pc_indiiddsit varchar(1), pc_azcom varchar(1),
  pc_ricmimp decimal(18,6), pc_ricmpro decimal(18,6), pc_stseimp varchar(1), pc_stsepro varchar(1));

CREATE TABLE tabpcon (tb_codpcon varchar(20), tb_pcprof varchar(1));

CREATE TABLE tabgruc (tb_codpcon varchar(20), tb_codgruc int, tb_sezbil smallint);

CREATE TABLE tabclas (tb_codpcon varchar(20), tb_gruclas int, tb_codclas int, tb_darave varchar(1));

CREATE TABLE tabmast (tb_codpcon varchar(20), tb_clasmast int, tb_codmast int, tb_tipomast varchar(1),
  tb_sezbilm smallint);

CREATE TABLE tabregb (codditt varchar(12), tb_regbdata datetime, tb_regbnum int);

CREATE TABLE tablipe (codditt varchar(12), tb_lipeanno int, tb_lipemese int, tb_lipecodatti int, tb_prodef varchar(1),
  tb_darielab varchar(1));

CREATE TABLE budget (bu_tipork varchar(1), bu_escomp int, bu_conto int, bu_commeca int, bu_subcommeca varchar(20),
  bu_codcena int, bu_codcfam varchar(20));

CREATE TABLE tttasks (instid int, codditt varchar(12), tsk_commeca int, tsk_prevnum int, tsk_prevrev smallint,
  tsk_varid smallint, tsk_taskid int, tsk_uidpadre int, tsk_livello smallint, tsk_uid0 int, tsk_uid1 int, tsk_uid2 int,
  tsk_uid3 int, tsk_posiz0 int, tsk_posiz1 int, tsk_posiz2 int, tsk_posiz3 int, tsk_summary varchar(1),
  tsk_ricprev varchar(20), tsk_prevgrup varchar(1), tsk_darave varchar(1), tsk_gestcost varchar(1),
  tsk_flevas varchar(1), tsk_ordflevas varchar(1), tsk_rilasciato varchar(1), tsk_basecost decimal(18,6),
  tsk_baseprz decimal(18,6), tsk_impbase decimal(18,6), tsk_percpz decimal(18,6), tsk_percpr decimal(18,6),
  tsk_actcost decimal(18,6), tsk_remcost decimal(18,6), tsk_cost decimal(18,6), tsk_diffcost decimal(18,6),
  tsk_totactcost decimal(18,6), tsk_totremcost decimal(18,6), tsk_totcost decimal(18,6), tsk_totdiffcost decimal(18,6),
  tsk_baseqta decimal(18,6), tsk_basework decimal(18,6), tsk_codcapi varchar(20), tsk_descapi varchar(100),
  tsk_codtarg varchar(20), tsk_destarg varchar(100), tsk_codctap varchar(20), tsk_desctap varchar(100),
  tsk_codctas varchar(20), tsk_descr varchar(100), tsk_posiz int, tsk_progdate varchar(1), tsk_startdate datetime,
  tsk_finishdate datetime, tsk_actstart datetime, tsk_actfinish datetime, tsk_basestart datetime,
  tsk_basefinish datetime, tsk_ultagg datetime, tsk_datins datetime, tsk_opnomeo varchar(20), tsk_opnome varchar(20),
  tsk_deadline datetime, tsk_basecostun decimal(18,6), tsk_baseprzun decimal(18,6), tsk_work decimal(18,6),
  tsk_actwork decimal(18,6), tsk_remwork decimal(18,6), tsk_qta decimal(18,6), tsk_actqta decimal(18,6),
  tsk_remqta decimal(18,6), tsk_pctworkcomp decimal(18,6), tsk_progprev int, tsk_codforn int, tsk_codinca int,
  tsk_coddestin int, tsk_success varchar(20), tsk_relsucc varchar(20), tsk_codttas varchar(20), tsk_codart varchar(50),
  tsk_codlavo int, tsk_contoca int, tsk_codcent varchar(20), tsk_codcena varchar(20), tsk_codcfam varchar(20),
  tsk_escompca varchar(20), tsk_ump varchar(20), tsk_umwork varchar(20), tsk_datini datetime, tsk_datfin datetime,
  tsk_data1 datetime, tsk_data2 datetime, tsk_data3 datetime, tsk_data4 datetime, tsk_data5 datetime,
  tsk_stato varchar(20), tsk_note1 varchar(255), tsk_note2 varchar(255), tsk_offcost decimal(18,6),
  tsk_ordcost decimal(18,6), tsk_offflevas varchar(1), tsk_offremcost decimal(18,6), tsk_ordremcost decimal(18,6),
  tsk_tipotask varchar(1), tsk_sulcant varchar(20), tsk_rdaem varchar(20), tsk_genrda varchar(20),
  tsk_codrumod varchar(20), tsk_codvcl varchar(20), tsk_perqta decimal(18,6), tsk_nlayout int,
  tsk_diffwork decimal(18,6), tsk_diffqta decimal(18,6), tsk_ordcostprg decimal(18,6), tsk_orddiffcost decimal(18,6),
  tsk_offcostprg decimal(18,6), tsk_offdiffcost decimal(18,6), tsk_ordqta decimal(18,6), tsk_ordqtaprg decimal(18,6),
  tsk_orddiffqta decimal(18,6), tsk_ordremqta decimal(18,6), tsk_ordwork decimal(18,6), tsk_ordworkprg decimal(18,6),
  tsk_orddiffwork decimal(18,6), tsk_ordremwork decimal(18,6), tsk_totqta decimal(18,6), tsk_totdiffqta decimal(18,6),
  tsk_totwork decimal(18,6), tsk_totdiffwork decimal(18,6), tsk_offqta decimal(18,6), tsk_offqtaprg decimal(18,6),
  tsk_offdiffqta decimal(18,6), tsk_offremqta decimal(18,6), tsk_offwork decimal(18,6), tsk_offworkprg decimal(18,6),
  tsk_offdiffwork decimal(18,6), tsk_offremwork decimal(18,6), tsk_ricdur varchar(20), tsk_dur decimal(18,6),
  tsk_actdur decimal(18,6), tsk_remdur decimal(18,6), tsk_basedur decimal(18,6), tsk_diffdur decimal(18,6),
  tsk_nfigli int, tsk_pctordcomp decimal(18,6));

CREATE TABLE ttprevent (instid int, codditt varchar(12), pre_commeca int, pre_prevnum int, pre_prevrev smallint,
  pre_varid smallint, pre_intest varchar(1), pre_stato varchar(1), pre_przconc decimal(18,6),
  pre_costotot decimal(18,6), pre_prztot decimal(18,6), pre_ricar decimal(18,6), pre_actcost decimal(18,6),
  pre_remcost decimal(18,6), pre_cost decimal(18,6), pre_diffcost decimal(18,6), pre_totactcost decimal(18,6),
  pre_totremcost decimal(18,6), pre_totcost decimal(18,6), pre_totdiffcost decimal(18,6),
  pre_basecostind decimal(18,6), pre_actcostind decimal(18,6), pre_costind decimal(18,6),
  pre_basefattdef decimal(18,6), pre_actfattdef decimal(18,6), pre_remfattdef decimal(18,6),
  pre_difffattdef decimal(18,6), pre_basefattacc decimal(18,6), pre_actfattacc decimal(18,6),
  pre_remfattacc decimal(18,6), pre_difffattacc decimal(18,6));

CREATE TABLE attprevcd (codditt varchar(12), apd_codattp int, apd_tiporiga varchar(1), apd_quant decimal(18,6));

CREATE TABLE tabcope (codditt varchar(12), tb_codcope smallint, tb_flcs varchar(1));

CREATE TABLE tabtaco (codditt varchar(12), tb_codtaco smallint, tb_color int, tb_agenda varchar(1));

CREATE TABLE tabtchi (codditt varchar(12), tb_codtchi smallint);

CREATE TABLE cract (codditt varchar(12), ca_codcrac int, ca_codlead int, ca_codtaco smallint, ca_oggetto varchar(100),
  ca_opnomeinc varchar(20), ca_luogo varchar(50), ca_note varchar(255), ca_dataprev datetime, ca_oraprev varchar(5),
  ca_temppr decimal(18,6));

CREATE TABLE cractopp (codditt varchar(12), cap_codcrac int, cap_dataes datetime, cap_oraes varchar(5),
  cap_tempes decimal(18,6), cap_status varchar(1), cap_opcrmincpr varchar(20));

CREATE TABLE acccrm (codditt varchar(12), opcr_opnome varchar(20), opcr_alopnome varchar(20), opcr_crmvis varchar(1));

CREATE TABLE artfasi (codditt varchar(12), af_codart varchar(50), af_fase smallint, af_descr varchar(40));

CREATE TABLE attivit (codditt varchar(12), at_tipork varchar(1), at_anno smallint, at_serie varchar(3), at_numord int,
  at_riga int, at_fase smallint, at_codlavo varchar(10), at_netpid varchar(50), at_qtapr decimal(18,6),
  at_qtaes decimal(18,6), at_tempattpr decimal(18,6), at_tempesepr decimal(18,6), at_dtpianini datetime,
  at_dtpianfin datetime, at_dtrichini datetime, at_dtrichfin datetime);

CREATE TABLE tablavo (codditt varchar(12), tb_codlavo varchar(10), tb_deslavo varchar(40));

CREATE TABLE assris (codditt varchar(12), as_tipork varchar(1), as_anno smallint, as_serie varchar(3), as_numord int,
  as_riga int, as_fase smallint, as_codcent int);

CREATE TABLE dichint (codditt varchar(12), di_tipo varchar(1), di_anno smallint, di_numero int, di_conto int,
  di_tipodich varchar(1), di_datainval datetime, di_datascad datetime, di_chiusa varchar(1));

CREATE TABLE moviva (codditt varchar(12), mi_datreg datetime, mi_numreg int, mi_riga int);

CREATE TABLE caucset (cs_codcauc int, cs_riga int);

CREATE TABLE anaditac (codditt varchar(12), ac_mgdi varchar(1));

CREATE TABLE priana2 (codditt varchar(12), pa2_progr int, pa2_rigarg int, pa2_escomp int, pa2_conto int,
  pa2_codcena int, pa2_codcfam varchar(6), pa2_commeca int, pa2_subcommeca varchar(20), pa2_idwbs int, pa2_coddivi int,
  pa2_codstab int, pa2_unmis varchar(3), pa2_quant decimal(18,6), pa2_quantda decimal(18,6), pa2_darave varchar(1),
  pa2_importo decimal(18,6), pa2_importoda decimal(18,6), pa2_idrigacontrop int, pa2_origine varchar(1),
  pa2_mmtipork varchar(1), pa2_mmanno int, pa2_mmserie varchar(3), pa2_mmnumdoc int, pa2_mmriga int,
  pa2_datdoc datetime, pa2_numdoc int, pa2_alfdoc varchar(3), pa2_datreg datetime, pa2_numreg int, pa2_riga int,
  pa2_datini datetime, pa2_datfin datetime, pa2_integr varchar(1), pa2_contocg int, pa2_codcaca int, pa2_lcerigaa int,
  pa2_codart varchar(50), pa2_fase int, pa2_codcli int, pa2_ultagg datetime, pa2_opnome varchar(20),
  pa2_mmtiporkt varchar(1), pa2_pmqtadis decimal(18,6), pa2_pmvaldis decimal(18,6), pa2_pmsalcon varchar(1),
  pa2_note varchar(255));

CREATE TABLE lavcent (codditt varchar(12), lce_tipork varchar(1), lce_anno int, lce_serie varchar(3), lce_numdoc int,
  lce_riga int, lce_rigaa int, lce_controp int, lce_contocontr int, lce_valore decimal(18,6), lce_valmo decimal(18,6),
  lce_qtaes decimal(18,6), lce_qtascart decimal(18,6), lce_tempatte decimal(18,6), lce_tempese decimal(18,6),
  lce_codcena int, lce_codcfam varchar(6), lce_commeca int, lce_subcommeca varchar(20), lce_pmtaskid int,
  lce_pmqtadis decimal(18,6), lce_pmqtadisq decimal(18,6), lce_pmvaldis decimal(18,6), lce_pmsalcon varchar(1),
  lce_note varchar(255));

CREATE TABLE tabcaum (tb_codcaum int, tb_testci varchar(1), tb_codcacadd int, tb_codcacalv int);

CREATE TABLE tabcaca (tb_codcaca int, tb_dqta varchar(1), tb_aqta varchar(1));

CREATE TABLE anagca (codditt varchar(12), ac_conto int, ac_unmis varchar(3), ac_richcena varchar(1),
  ac_richcfam varchar(1), ac_richcomm varchar(1), ac_richdivi varchar(1), ac_richstab varchar(1),
  ac_richarti varchar(1), ac_richcli varchar(1));

CREATE TABLE tabpecx (codditt varchar(12), tb_cauqtapro int);

CREATE TABLE tabpeve (tb_codpeve int, tb_contrriac int, tb_contrriin int, tb_contrimba int, tb_contrribo int);

CREATE TABLE tabpeac (tb_codpeac int, tb_acontrriac int, tb_acontrriin int, tb_acontrimba int, tb_acontrribo int);

CREATE TABLE caschebud (pb_tipork varchar(1), pb_codgrua int, pb_escompg int, pb_rev int, pb_codtcdc int,
  pb_coddica varchar(20), pb_riga int, pb_ordin int, pb_codscbg int, pb_tipovoc varchar(1), pb_tipoconsu varchar(1),
  pb_darave varchar(1));

CREATE TABLE tabscbg (tb_codscbg int, tb_ordin int);

CREATE TABLE cabudget (codditt varchar(12), bu_tipork varchar(1), bu_codgrua int, bu_escompg int, bu_rev int,
  bu_codtcdc int, bu_coddica varchar(20), bu_coddicv varchar(20), bu_riga int, bu_mese int, bu_anno int,
  bu_codcena int, bu_codcfam varchar(6), bu_commeca int, bu_coddivi int, bu_codstab int, bu_codart varchar(50),
  bu_fase int, bu_codcli int, bu_val decimal(18,6), bu_qta decimal(18,6), bu_valcon decimal(18,6),
  bu_qtacon decimal(18,6));

CREATE TABLE contrda (codditt varchar(12), cd_codart varchar(50), cd_conto int, cd_codsgme int, cd_codcent int,
  cd_fase int, cd_codcaum int, cd_dtinval datetime, cd_dtfival datetime, cd_codtcon int, cd_codpcam int,
  cd_codclaq int, cd_codlivq int);

CREATE TABLE proeseb (codditt varchar(12), pes_commeca int, pes_esecid int, pes_taskid int, pes_qtaesec decimal(18,6),
  pes_workesec decimal(18,6), pes_salcon varchar(1), pes_pctworkcomp decimal(18,6), pes_diffwork decimal(18,6),
  pes_remworkdop decimal(18,6), pes_diffqta decimal(18,6), pes_remqtadop decimal(18,6), pes_costesec decimal(18,6),
  pes_data datetime, pes_diffcost decimal(18,6), pes_remcostdop decimal(18,6), pes_note varchar(255),
  pes_opnome varchar(20), pes_segno int, pes_tipork varchar(1), pes_ortipork varchar(1), pes_oranno int,
  pes_orserie varchar(3), pes_ornum int, pes_orriga int, pes_mmtipork varchar(1), pes_mmanno int,
  pes_mmserie varchar(3), pes_mmnum int, pes_mmriga int, pes_paprogr int, pes_olprogr int, pes_elabor varchar(1));

CREATE TABLE ttproesec (instid int, codditt varchar(12), pes_commeca int, pes_esecid int, pes_taskid int,
  pes_qtaesec decimal(18,6), pes_workesec decimal(18,6), pes_salcon varchar(1), pes_pctworkcomp decimal(18,6),
  pes_diffwork decimal(18,6), pes_remworkdop decimal(18,6), pes_diffqta decimal(18,6), pes_remqtadop decimal(18,6),
  pes_costesec decimal(18,6), pes_data datetime, pes_diffcost decimal(18,6), pes_remcostdop decimal(18,6),
  pes_note varchar(255), pes_opnome varchar(20), pes_segno int, pes_tipork varchar(1), pes_ortipork varchar(1),
  pes_oranno int, pes_orserie varchar(3), pes_ornum int, pes_orriga int, pes_mmtipork varchar(1), pes_mmanno int,
  pes_mmserie varchar(3), pes_mmnum int, pes_mmriga int, pes_paprogr int, pes_olprogr int, pes_elabor varchar(1));

CREATE TABLE ttprianax (codditt varchar(12), instid int, pa_progr int, pa_commeca int, pa_pmtaskid int, pa_numreg int,
  pa_datreg datetime, pa_darave varchar(1), pa_origine varchar(1), pa_quantda decimal(18,6),
  pa_importoda decimal(18,6), pa_pmqtadis decimal(18,6), pa_pmvaldis decimal(18,6), pa_pmsalcon varchar(1),
  pa_note varchar(255));

CREATE TABLE analotti (codditt varchar(12), alo_lotto int, alo_codart varchar(50), alo_lottox varchar(50));

CREATE TABLE scadenec (codditt varchar(12), sc_conto int, sc_datdoc datetime, sc_datsca datetime, sc_dtprevip datetime,
  sc_darave varchar(1), sc_codstpg int, sc_integr varchar(1), sc_fldatprbl varchar(1), sc_flsaldato varchar(1));

CREATE TABLE clistpg (codditt varchar(12), cts_conto int, cts_codstpg int, cts_ggritmed int);

CREATE TABLE tabrtst (codditt varchar(12), tb_codstpg int, tb_trating varchar(3), tb_ggritmed int, tb_ggritmedpag int);

CREATE TABLE tabstpg (tb_codstpg int, tb_ggmedinc int, tb_ggmedpag int);

-- A new installation's catalogue of the code tables and work tables above.
INSERT INTO ordertbl (ot_nometab, ot_perditta, ot_instid) VALUES
  ('tabmaga', 'S', 0), ('tabumis', 'S', 0), ('tabesco', 'S', 0), ('tabtpbf', 'S', 0), ('tabcauc', 'N', 0),
  ('tabcove', 'S', 0), ('tabcovp', 'N', 0), ('tabling', 'N', 0), ('tabstab', 'S', 0), ('tabpaga', 'N', 0),
  ('tabcovg', 'N', 0), ('tabvalu', 'N', 0), ('tabciva', 'N', 0), ('tabpcon', 'N', 0), ('tabgruc', 'N', 0),
  ('tabclas', 'N', 0), ('tabmast', 'N', 0), ('tabcope', 'S', 0), ('tabtaco', 'S', 0), ('tabtchi', 'S', 0),
  ('tablavo', 'S', 0), ('tabcaum', 'N', 0), ('tabcaca', 'N', 0), ('tabpeve', 'N', 0), ('tabpeac', 'N', 0),
  ('tabscbg', 'N', 0), ('tabstpg', 'N', 0),
  ('ttkeys', 'S', 0), ('ttanconf', 'S', 0), ('tttasks', 'S', 0), ('ttprevent', 'S', 0), ('ttproesec', 'S', 0),
  ('ttprianax', 'S', 0);
