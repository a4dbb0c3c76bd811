-- Database stand-in: the host program's tables, with only the columns that cldctgest.vb reads,
-- and SQL Server's catalog (sys.databases, sysobjects, syscolumns, syscomments) as views over
-- MariaDB's information_schema. Loaded by db.sh into sytavan_ditta (company) and sytavan_prc.

CREATE DATABASE IF NOT EXISTS sys;
CREATE OR REPLACE VIEW sys.databases AS
  SELECT SCHEMA_NAME AS name,
         (SELECT VARIABLE_VALUE = 'ON' FROM information_schema.GLOBAL_VARIABLES
          WHERE VARIABLE_NAME = 'READ_ONLY') AS is_read_only
  FROM information_schema.SCHEMATA;

USE sytavan_ditta;

CREATE VIEW sysobjects AS
  SELECT TABLE_NAME AS id, TABLE_NAME AS name
  FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE();
CREATE VIEW syscolumns AS
  SELECT TABLE_NAME AS id, COLUMN_NAME AS name,
         CASE WHEN COLUMN_DEFAULT IS NOT NULL THEN CONCAT(TABLE_NAME, '.', COLUMN_NAME) END AS cdefault
  FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE();
CREATE VIEW syscomments AS
  SELECT CONCAT(TABLE_NAME, '.', COLUMN_NAME) AS id
  FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND COLUMN_DEFAULT IS NOT NULL;

CREATE TABLE ordertbl (
  ot_order int NOT NULL, ot_nometab varchar(30) NOT NULL, ot_descr varchar(255),
  ot_instid int, ot_sw varchar(20), ot_perditta varchar(1), ot_istmp varchar(1), ot_aggiorna varchar(1));

CREATE TABLE tablipe (
  codditt varchar(12) NOT NULL, tb_lipeanno smallint NOT NULL, tb_lipemese smallint NOT NULL,
  tb_lpmentri varchar(1) NOT NULL, tb_lipecodatti smallint NOT NULL,
  tb_totivadov decimal(19,4) NOT NULL DEFAULT 0, tb_ivadavers decimal(19,4) NOT NULL DEFAULT 0,
  tb_interessi decimal(19,4) NOT NULL DEFAULT 0, tb_ivaacredi decimal(19,4) NOT NULL DEFAULT 0);

CREATE TABLE tabatti (
  codditt varchar(12) NOT NULL, tb_anno smallint NOT NULL, tb_codatti smallint NOT NULL,
  tb_atmentri varchar(1) NOT NULL, tb_ventilcorr varchar(1) NOT NULL DEFAULT 'N',
  tb_74ter varchar(1) NOT NULL DEFAULT 'N', tb_beniusat varchar(1) NOT NULL DEFAULT 'N');

CREATE TABLE anaziva (
  codditt varchar(12) NOT NULL, ai_aanno smallint NOT NULL, ai_codditcg varchar(12) NOT NULL,
  ai_dtinivagr datetime, ai_dtfiivagr datetime);

CREATE TABLE moviva (
  codditt varchar(12) NOT NULL, mi_datreg datetime, mi_numreg int, mi_datreg3 datetime,
  mi_tregiva varchar(1) NOT NULL, mi_nregiva smallint NOT NULL, mi_contocf int NOT NULL,
  mi_codiva varchar(4) NOT NULL, mi_causale varchar(4) NOT NULL,
  mi_annpar smallint, mi_alfpar varchar(10), mi_numpar int,
  mi_integr varchar(1) NOT NULL DEFAULT 'N', mi_tipoivaed varchar(1) NOT NULL DEFAULT ' ',
  mi_imponib decimal(19,4) NOT NULL DEFAULT 0, mi_importo decimal(19,4) NOT NULL DEFAULT 0,
  mi_aliqiva decimal(19,4) NOT NULL DEFAULT 0);

CREATE TABLE anagra (
  codditt varchar(12) NOT NULL, an_conto int NOT NULL, an_descr1 varchar(50),
  an_pariva varchar(20), an_ckfe varchar(1) NOT NULL DEFAULT ' ');

CREATE TABLE tabduri (
  codditt varchar(12) NOT NULL, tb_anno smallint NOT NULL, tb_utipreg varchar(1) NOT NULL,
  tb_unumreg smallint NOT NULL, tb_ucodatti smallint NOT NULL, tb_ftfig varchar(1) NOT NULL DEFAULT 'N');

CREATE TABLE tabciva (
  tb_codciva varchar(4) NOT NULL, tb_desciva varchar(50), tb_tipiva smallint NOT NULL,
  tb_art15 varchar(1) NOT NULL DEFAULT 'N');

CREATE TABLE tabcauc (tb_codcauc varchar(4) NOT NULL, tb_tipreg2 varchar(1) NOT NULL DEFAULT ' ');

CREATE TABLE tabanaz (codditt varchar(12) NOT NULL, tb_azpiva varchar(20));

CREATE TABLE estromis (
  codditt varchar(12) NOT NULL, es_lipeanno smallint NOT NULL, es_lipemese smallint NOT NULL,
  es_lpmentri varchar(1) NOT NULL, es_origestr varchar(1) NOT NULL, es_importo decimal(19,4) NOT NULL DEFAULT 0);

USE sytavan_prc;

CREATE TABLE menupop (
  MnLivello varchar(1), MnLiv1 varchar(2), MnLiv2 varchar(2), MnLiv3 varchar(2), MnDescr varchar(255),
  MnProgr varchar(20), MnParam varchar(255), MnCaption varchar(255), MnNomtabella varchar(30),
  MnLungcodice smallint, MnLungdescr smallint, MnCodstringa varchar(1), MnSw varchar(20), MnChlocdit varchar(1));

CREATE TABLE accmoduli (mnmd_nomprog varchar(20) NOT NULL, mnmd_modulo smallint NOT NULL, mnmd_abilit varchar(1));

-- Behind GetSettingBus: one stored value per program, section, subsection and key.
CREATE TABLE settings (
  programma varchar(20) NOT NULL, sezione varchar(50) NOT NULL, sottosezione varchar(50) NOT NULL,
  chiave varchar(50) NOT NULL, valore varchar(255));
