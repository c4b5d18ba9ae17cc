-- The plug-in's tables, and in schema dbo the stored procedures it calls (PostgreSQL, reached
-- through the SQL Server stand-in). Loading it again starts from an empty database.
DROP SCHEMA IF EXISTS dbo CASCADE;
CREATE SCHEMA dbo;

CREATE TABLE dbo.dokumenttyp (dokumenttypnr int PRIMARY KEY, email_versand boolean NOT NULL DEFAULT false);
CREATE TABLE dbo.dokument (dokumentid varchar(22) PRIMARY KEY, dokumenttypnr int REFERENCES dbo.dokumenttyp, mutiert_am timestamp);
CREATE TABLE dbo.dokumentinhalt (dokumentid varchar(22) PRIMARY KEY REFERENCES dbo.dokument, inhalt bytea NOT NULL);
CREATE TABLE dbo.dokumentwerte (dokumentid varchar(22) REFERENCES dbo.dokument, dokumentinfonr int,
  inhalt varchar(1024), mutiert_am timestamp, mutierer int, aktiv int NOT NULL, PRIMARY KEY (dokumentid, dokumentinfonr));
CREATE TABLE dbo.statushistory (statushistorynr int PRIMARY KEY, dokumentid varchar(22) REFERENCES dbo.dokument, status int);

CREATE FUNCTION dbo.sp_dokument_selectone(dokumentid varchar) RETURNS TABLE (dokumenttypnr int, mutiert_am timestamp)
  LANGUAGE sql AS 'SELECT d.dokumenttypnr, d.mutiert_am FROM dbo.dokument d WHERE d.dokumentid = $1';
CREATE FUNCTION dbo.sp_dokument_update(dokumentid varchar, dokumenttypnr int, mutiert_am timestamp) RETURNS void
  LANGUAGE sql AS 'UPDATE dbo.dokument d SET dokumenttypnr = $2, mutiert_am = $3 WHERE d.dokumentid = $1';
CREATE FUNCTION dbo.sp_dokumenttyp_selectone(dokumenttypnr int) RETURNS TABLE (email_versand boolean)
  LANGUAGE sql AS 'SELECT t.email_versand FROM dbo.dokumenttyp t WHERE t.dokumenttypnr = $1';
CREATE FUNCTION dbo.sp_dokumentinhalt_get(dokumentid varchar) RETURNS TABLE (inhalt bytea)
  LANGUAGE sql AS 'SELECT i.inhalt FROM dbo.dokumentinhalt i WHERE i.dokumentid = $1';
CREATE FUNCTION dbo.sp_dokumentinhalt_save(dokumentid varchar, inhalt bytea) RETURNS void
  LANGUAGE sql AS 'INSERT INTO dbo.dokumentinhalt VALUES ($1, $2) ON CONFLICT (dokumentid) DO UPDATE SET inhalt = $2';
-- fnkt 1 writes one saved row back; fnkt 2 removes the document's values.
CREATE FUNCTION dbo.sp_restore_dokumentwerte(dokumentid varchar, dokumentinfonr int, value varchar,
  mutiertam timestamp, mutierer int, aktiv int, fnkt int) RETURNS void LANGUAGE sql AS '
  UPDATE dbo.dokumentwerte w SET inhalt = $3, mutiert_am = $4, mutierer = $5, aktiv = $6
    WHERE $7 = 1 AND w.dokumentid = $1 AND w.dokumentinfonr = $2;
  DELETE FROM dbo.dokumentwerte w WHERE $7 = 2 AND w.dokumentid = $1';
-- Returns the status history to the saved entry: later entries go.
CREATE FUNCTION dbo.sp_restore_statushistory(statushistorynr int, dokumentid varchar) RETURNS void
  LANGUAGE sql AS 'DELETE FROM dbo.statushistory h WHERE h.dokumentid = $2 AND h.statushistorynr > $1';
