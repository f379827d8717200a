-- Stand-in for the ERP database (SQL Server, schema CDN): only the tables and columns that the program
-- uses, with sample documents, and isnull() and + on texts so that its SQL Server queries run unchanged.
-- Dates are 'yyyy-mm-dd' texts, so that an empty "Dokumenty od dnia" compares as on SQL Server.
CREATE SCHEMA IF NOT EXISTS cdn;
CREATE OR REPLACE FUNCTION isnull(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';
DO $$ BEGIN
  CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
EXCEPTION WHEN duplicate_function THEN NULL;
END $$;

CREATE TABLE IF NOT EXISTS cdn.magazyny (mag_magid int PRIMARY KEY, mag_symbol text NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS cdn.towary (twr_twrid int PRIMARY KEY, twr_nazwafiskalna text);
CREATE TABLE IF NOT EXISTS cdn.tranag (
  trn_trnid int PRIMARY KEY, trn_numerpelny text NOT NULL DEFAULT '', trn_podnipe text,
  trn_statusstring text NOT NULL DEFAULT '', trn_datadok varchar(10) NOT NULL DEFAULT '',
  trn_magzrdid int NOT NULL, trn_razembrutto numeric(15,2) NOT NULL DEFAULT 0, trn_rodzaj int NOT NULL DEFAULT 0,
  trn_bufor int NOT NULL DEFAULT 0, trn_dekid int, trn_fiskalna int NOT NULL DEFAULT 0, trn_fiskalnaerr int);
CREATE TABLE IF NOT EXISTS cdn.traelem (
  tre_treid serial PRIMARY KEY, tre_trnid int NOT NULL, tre_twrid int NOT NULL, tre_twrnazwa text NOT NULL DEFAULT '',
  tre_stawka numeric(5,2) NOT NULL DEFAULT 0, tre_cenat numeric(15,4) NOT NULL DEFAULT 0,
  tre_iloscjm numeric(15,4) NOT NULL DEFAULT 0, tre_jm text NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS cdn.detalstantranag (
  dstrn_trnid int PRIMARY KEY, dstrn_numerpelny text NOT NULL DEFAULT '', dstrn_datadok varchar(10) NOT NULL DEFAULT '',
  dstrn_razembrutto numeric(15,2) NOT NULL DEFAULT 0, dstrn_fiskalna int NOT NULL DEFAULT 0, dstrn_fiskalnaerr int);

INSERT INTO cdn.magazyny VALUES (1, 'MAG') ON CONFLICT DO NOTHING;
INSERT INTO cdn.towary VALUES (1, 'CHLEB') ON CONFLICT DO NOTHING;
INSERT INTO cdn.tranag (trn_trnid, trn_numerpelny, trn_datadok, trn_magzrdid, trn_razembrutto, trn_fiskalna)
  VALUES (1, 'PA/1/2026', '2026-12-14', 1, 8.50, 1), (2, 'PA/2/2026', '2026-12-15', 1, 4.20, 0) ON CONFLICT DO NOTHING;
INSERT INTO cdn.traelem (tre_trnid, tre_twrid, tre_twrnazwa, tre_stawka, tre_cenat, tre_iloscjm, tre_jm)
  SELECT * FROM (VALUES (1, 1, 'Chleb', 5, 4.25, 2, 'szt'), (2, 1, 'Chleb', 5, 4.20, 1, 'szt')) AS t
  WHERE NOT EXISTS (SELECT 1 FROM cdn.traelem);
