-- Company database (DBAZI): the tables and columns that the jobs use, in their plainest form.

CREATE TABLE ordertbl (ot_nometab varchar(30), ot_perditta varchar(1), ot_instid int);

CREATE TABLE tabnuma (codditt varchar(12), tb_numtipo varchar(2), tb_numserie varchar(3), tb_numcodl int, tb_numprog int, tb_numprog2 int,
  tb_numdata datetime, tb_numdata2 datetime, tb_numflag varchar(1), tb_numflag2 varchar(1), tb_numval decimal(18,6), tb_numval2 decimal(18,6));

CREATE TABLE tabnumg (tb_numtipog varchar(2), tb_numserieg varchar(3), tb_numcodlg int, tb_numprogg int);

-- H
CREATE TABLE tasks (codditt varchar(12), tsk_commeca int, tsk_prevnum int, tsk_prevrev smallint, tsk_varid smallint, tsk_taskid int, tsk_uidpadre int, tsk_livello smallint, tsk_uid0 int, tsk_uid1 int, tsk_uid2 int, tsk_uid3 int, tsk_posiz0 int, tsk_posiz1 int, tsk_posiz2 int, tsk_posiz3 int,
  tsk_summary varchar(1), tsk_ricprev varchar(1), tsk_prevgrup varchar(1), tsk_darave varchar(1), tsk_gestcost varchar(1), tsk_flevas varchar(1), tsk_ordflevas varchar(1), tsk_rilasciato varchar(1),
  tsk_basecost decimal(18,6), tsk_baseprz decimal(18,6), tsk_impbase decimal(18,6), tsk_percpz decimal(18,6), tsk_percpr decimal(18,6), tsk_actcost decimal(18,6), tsk_remcost decimal(18,6), tsk_cost decimal(18,6), tsk_diffcost decimal(18,6), tsk_totactcost decimal(18,6), tsk_totremcost decimal(18,6), tsk_totcost decimal(18,6), tsk_totdiffcost decimal(18,6), tsk_baseqta decimal(18,6), tsk_basework decimal(18,6));

CREATE TABLE tttasks (instid int, codditt varchar(12), tsk_commeca int, tsk_prevnum int, tsk_prevrev smallint, tsk_varid smallint, tsk_taskid int, tsk_uidpadre int, tsk_livello smallint, tsk_uid0 int, tsk_uid1 int, tsk_uid2 int, tsk_uid3 int, tsk_posiz0 int, tsk_posiz1 int, tsk_posiz2 int, tsk_posiz3 int,
  tsk_summary varchar(1), tsk_ricprev varchar(1), tsk_prevgrup varchar(1), tsk_darave varchar(1), tsk_gestcost varchar(1), tsk_flevas varchar(1), tsk_ordflevas varchar(1), tsk_rilasciato varchar(1),
  tsk_basecost decimal(18,6), tsk_baseprz decimal(18,6), tsk_impbase decimal(18,6), tsk_percpz decimal(18,6), tsk_percpr decimal(18,6), tsk_actcost decimal(18,6), tsk_remcost decimal(18,6), tsk_cost decimal(18,6), tsk_diffcost decimal(18,6), tsk_totactcost decimal(18,6), tsk_totremcost decimal(18,6), tsk_totcost decimal(18,6), tsk_totdiffcost decimal(18,6), tsk_baseqta decimal(18,6), tsk_basework decimal(18,6));

CREATE TABLE prevent (codditt varchar(12), pre_commeca int, pre_prevnum int, pre_prevrev smallint, pre_varid smallint, pre_intest varchar(1), pre_stato varchar(1),
  pre_przconc decimal(18,6), pre_costotot decimal(18,6), pre_prztot decimal(18,6), pre_ricar decimal(18,6), pre_actcost decimal(18,6), pre_remcost decimal(18,6), pre_cost decimal(18,6), pre_diffcost decimal(18,6), pre_totactcost decimal(18,6), pre_totremcost decimal(18,6), pre_totcost decimal(18,6), pre_totdiffcost decimal(18,6), pre_basecostind decimal(18,6), pre_actcostind decimal(18,6), pre_costind decimal(18,6), pre_basefattdef decimal(18,6), pre_actfattdef decimal(18,6), pre_remfattdef decimal(18,6), pre_difffattdef decimal(18,6), pre_basefattacc decimal(18,6), pre_actfattacc decimal(18,6), pre_remfattacc decimal(18,6), pre_difffattacc decimal(18,6));

CREATE TABLE ttprevent (instid int, codditt varchar(12), pre_commeca int, pre_prevnum int, pre_prevrev smallint, pre_varid smallint, pre_intest varchar(1), pre_stato varchar(1),
  pre_przconc decimal(18,6), pre_costotot decimal(18,6), pre_prztot decimal(18,6), pre_ricar decimal(18,6), pre_actcost decimal(18,6), pre_remcost decimal(18,6), pre_cost decimal(18,6), pre_diffcost decimal(18,6), pre_totactcost decimal(18,6), pre_totremcost decimal(18,6), pre_totcost decimal(18,6), pre_totdiffcost decimal(18,6), pre_basecostind decimal(18,6), pre_actcostind decimal(18,6), pre_costind decimal(18,6), pre_basefattdef decimal(18,6), pre_actfattdef decimal(18,6), pre_remfattdef decimal(18,6), pre_difffattdef decimal(18,6), pre_basefattacc decimal(18,6), pre_actfattacc decimal(18,6), pre_remfattacc decimal(18,6), pre_difffattacc decimal(18,6));

CREATE TABLE leads (codditt varchar(12), le_codlead int, le_descr1 varchar(50), le_indir varchar(50), le_cap varchar(9), le_citta varchar(50),
  le_prov varchar(2), le_stato varchar(3), le_telef varchar(20), le_faxtlx varchar(20), le_cell varchar(20), le_email varchar(100));

CREATE TABLE attprevc (codditt varchar(12), ap_codattp int, ap_codlead int, ap_codchia int, ap_codtaco smallint, ap_opinc int, ap_opinc1 int, ap_opinc2 int,
  ap_opinc3 int, ap_opinc4 int, ap_opinc5 int, ap_opinc6 int, ap_opinc7 int, ap_opinc8 int, ap_oggetto varchar(100), ap_luogo varchar(50),
  ap_flevas varchar(1), ap_confermato varchar(1), ap_note varchar(255), ap_dataprev datetime, ap_oraprev varchar(5));

CREATE TABLE attprevcd (codditt varchar(12), apd_codattp int, apd_tiporiga varchar(1), apd_quant decimal(18,6));

CREATE TABLE nnchiam (codditt varchar(12), op_codchia int, op_codtchi smallint, op_codart varchar(50), op_oggetto varchar(100));

CREATE TABLE organig (codditt varchar(12), og_progr int, og_coperat varchar(20), og_codcope smallint);

CREATE TABLE tabcope (codditt varchar(12), tb_codcope smallint, tb_flcs varchar(1));

CREATE TABLE tabtaco (codditt varchar(12), tb_codtaco smallint, tb_color int, tb_agenda varchar(1));

CREATE TABLE tabtchi (codditt varchar(12), tb_codtchi smallint);

CREATE TABLE artico (codditt varchar(12), ar_codart varchar(50), ar_descr varchar(100));

CREATE TABLE cract (codditt varchar(12), ca_codcrac int, ca_codlead int, ca_codtaco smallint, ca_oggetto varchar(100), ca_opnomeinc varchar(20),
  ca_luogo varchar(50), ca_note varchar(255), ca_dataprev datetime, ca_oraprev varchar(5), ca_temppr decimal(18,6));

CREATE TABLE cractopp (codditt varchar(12), cap_codcrac int, cap_dataes datetime, cap_oraes varchar(5), cap_tempes decimal(18,6), cap_status varchar(1),
  cap_opcrmincpr varchar(20));

CREATE TABLE acccrm (codditt varchar(12), opcr_opnome varchar(20), opcr_alopnome varchar(20), opcr_crmvis varchar(1));
