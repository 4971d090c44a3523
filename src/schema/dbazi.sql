-- Company database (DBAZI): the tables and columns that the jobs use, in their plainest form.

CREATE TABLE ordertbl (ot_nometab varchar(30), ot_perditta varchar(1), ot_instid int);

CREATE TABLE tabnuma (codditt varchar(12), tb_numtipo varchar(2), tb_numserie varchar(3), tb_numcodl int, tb_numprog int, tb_numprog2 int,
  tb_numdata datetime, tb_numdata2 datetime, tb_numflag varchar(1), tb_numflag2 varchar(1), tb_numval decimal(18,6), tb_numval2 decimal(18,6));

CREATE TABLE tabnumg (tb_numtipog varchar(2), tb_numserieg varchar(3), tb_numcodlg int, tb_numprogg int);
