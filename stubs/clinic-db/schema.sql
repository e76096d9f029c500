-- Stand-in for the clinic program's database (stubs/): the tables and columns that SyncDb and
-- DbHiDoctor name, in their plainest form, with one agenda. Each synced table keeps its sync id in
-- Fld1, its encrypted version history in Fld3, skipped history in Fld4 and its counter as a serial
-- column. No registration key is stored: Config holds an empty one.
CREATE TABLE "HiDbProperties" ("PropertyName" varchar(100) NOT NULL, "PropertyValue" text NOT NULL DEFAULT '',
  "Created" timestamp, "Modified" timestamp);
CREATE TABLE "Config" ("Confg_me_Param" text NOT NULL DEFAULT '');
CREATE TABLE "Ref" ("Ref_ln_Counter" serial PRIMARY KEY, "Fld1" varchar(40) NOT NULL, "Fld3" text NOT NULL DEFAULT '');
CREATE TABLE "Agendas" ("Age_ln_Counter" serial PRIMARY KEY, "Fld1" varchar(40) NOT NULL, "Fld3" text NOT NULL DEFAULT '',
  "Fld4" text NOT NULL DEFAULT '', "Age_tx_Nome" text NOT NULL DEFAULT '');
CREATE TABLE "Classificacoes" ("Clas_ln_Counter" serial PRIMARY KEY, "Fld1" varchar(40) NOT NULL, "Fld3" text NOT NULL DEFAULT '',
  "Fld4" text NOT NULL DEFAULT '', "Age_ln_Counter" integer NOT NULL DEFAULT 0, "Clas_tx_Nome" text NOT NULL DEFAULT '');
CREATE TABLE "Status" ("Stat_ln_Counter" serial PRIMARY KEY, "Fld1" varchar(40) NOT NULL, "Fld3" text NOT NULL DEFAULT '',
  "Fld4" text NOT NULL DEFAULT '', "Age_ln_Counter" integer NOT NULL DEFAULT 0, "Stat_tx_Nome" text NOT NULL DEFAULT '');
CREATE TABLE "Convenios" ("Conv_ln_Counter" serial PRIMARY KEY, "Fld1" varchar(40) NOT NULL, "Fld3" text NOT NULL DEFAULT '',
  "Fld4" text NOT NULL DEFAULT '', "Conv_tx_Nome" text NOT NULL DEFAULT '');
CREATE TABLE "Pacientes" ("Paci_ln_Counter" serial PRIMARY KEY, "Fld1" varchar(40) NOT NULL, "Fld3" text NOT NULL DEFAULT '',
  "Fld4" text NOT NULL DEFAULT '', "Paci_tx_Nome" text NOT NULL DEFAULT '', "Paci_ln_ConvenioPaciente" integer NOT NULL DEFAULT 0);
CREATE TABLE "Compromissos" ("Comp_ln_Counter" serial PRIMARY KEY, "Fld1" varchar(40) NOT NULL, "Fld3" text NOT NULL DEFAULT '',
  "Fld4" text NOT NULL DEFAULT '', "Age_ln_Counter" integer NOT NULL DEFAULT 0, "Comp_dt_DataHora" timestamp,
  "Comp_tx_Link" text NOT NULL DEFAULT '', "Comp_ln_Status" integer NOT NULL DEFAULT 0,
  "Comp_ln_Classificacao" integer NOT NULL DEFAULT 0, "Comp_tx_Descricao" text NOT NULL DEFAULT '');
CREATE TABLE "CompromissosData" ("CompD_ln_Counter" serial PRIMARY KEY, "Fld1" varchar(40) NOT NULL, "Fld3" text NOT NULL DEFAULT '',
  "Fld4" text NOT NULL DEFAULT '', "CompD_ln_Compromisso" integer NOT NULL DEFAULT 0, "CompD_tx_Texto" text NOT NULL DEFAULT '');
CREATE TABLE "Sch_Extend" ("Ext_ln_Counter" serial PRIMARY KEY, "Fld1" varchar(40) NOT NULL, "Fld3" text NOT NULL DEFAULT '',
  "Fld4" text NOT NULL DEFAULT '', "Age_ln_Counter" integer NOT NULL DEFAULT 0, "Ext_tx_RecID" varchar(40) NOT NULL DEFAULT '',
  "Ext_tx_Dados" text NOT NULL DEFAULT '');
CREATE TABLE "Sch_Contact" ("Cont_ln_Counter" serial PRIMARY KEY, "Fld1" varchar(40) NOT NULL, "Fld3" text NOT NULL DEFAULT '',
  "Fld4" text NOT NULL DEFAULT '', "Age_ln_Counter" integer NOT NULL DEFAULT 0, "Cont_tx_RecID" varchar(40) NOT NULL DEFAULT '',
  "Cont_tx_Telefone" text NOT NULL DEFAULT '');

INSERT INTO "HiDbProperties" ("PropertyName", "PropertyValue", "Created", "Modified") VALUES
  ('sxDBID', 'DB-STANDIN-0001', LOCALTIMESTAMP(0), LOCALTIMESTAMP(0)),
  ('sxVersionX', '15', LOCALTIMESTAMP(0), LOCALTIMESTAMP(0)),
  ('MedSync_Version', 'MedSync: 5-2-1', LOCALTIMESTAMP(0), LOCALTIMESTAMP(0)),
  ('sxVerMajor', '5', LOCALTIMESTAMP(0), LOCALTIMESTAMP(0)),
  ('sxVerMinor', '2', LOCALTIMESTAMP(0), LOCALTIMESTAMP(0)),
  ('sxVerRevision', '1', LOCALTIMESTAMP(0), LOCALTIMESTAMP(0));
INSERT INTO "Config" ("Confg_me_Param") VALUES ('');
INSERT INTO "Agendas" ("Fld1", "Age_tx_Nome") VALUES ('AGENDA1', 'Agenda principal');
