-- The database core (ContentFormatter, GlobalPar, ClassCollection): SQL Server's catalogue as the
-- core reads it, the tables of the admin overviews and the licence check, and their table functions.
SET client_min_messages TO warning;
SET search_path TO dbo, public;

-- Names compared without regard to case, as SQL Server compares object names.
CREATE EXTENSION IF NOT EXISTS citext WITH SCHEMA public;

-- SQL Server's catalogue of objects, as ContentFormatter.TableExists reads it: Type 'U' for a
-- table, 'V' for a view.
CREATE OR REPLACE VIEW sysobjects AS
  SELECT c.relname::varchar AS name, (CASE c.relkind WHEN 'v' THEN 'V' ELSE 'U' END)::varchar AS type
  FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
  WHERE n.nspname = 'dbo' AND c.relkind IN ('r', 'v', 'p');

-- information_schema.tables and .columns of the database, as SQL Server gives them (TableList,
-- ColumnGetType): the objects of schema dbo, names compared without regard to case, and
-- SQL Server's names of the column types.
CREATE OR REPLACE VIEW information_schema_tables AS
  SELECT table_catalog::varchar AS table_catalog, table_schema::varchar AS table_schema,
         table_name::citext AS table_name, table_type::varchar AS table_type
  FROM information_schema.tables WHERE table_schema = 'dbo';

CREATE OR REPLACE VIEW information_schema_columns AS
  SELECT table_name::citext AS table_name, column_name::citext AS column_name,
         (CASE udt_name WHEN 'int4' THEN 'int' WHEN 'int2' THEN 'smallint' WHEN 'int8' THEN 'bigint'
            WHEN 'timestamp' THEN 'datetime' WHEN 'float8' THEN 'float' WHEN 'bytea' THEN 'varbinary'
            WHEN 'bpchar' THEN 'char' WHEN 'bool' THEN 'bit' ELSE udt_name::varchar END)::varchar AS data_type,
         character_maximum_length::integer AS character_maximum_length, numeric_precision::integer AS numeric_precision,
         numeric_scale::integer AS numeric_scale, datetime_precision::integer AS datetime_precision,
         ordinal_position::integer AS ordinal_position
  FROM information_schema.columns WHERE table_schema = 'dbo';

-- Flexitime accounts (GetTVW_AdminGl, GetTVW_AdminKto).
CREATE TABLE IF NOT EXISTS T945_Gleitzeitkonto (
  T945_FirmaNr varchar(10) NOT NULL,
  T945_PersNr integer NOT NULL,
  T945_LAKonto varchar(20) NOT NULL,
  T945_Datum timestamp NOT NULL,
  T945_Lohnart varchar(20) NOT NULL,
  PRIMARY KEY (T945_FirmaNr, T945_PersNr, T945_LAKonto, T945_Datum, T945_Lohnart)
);
ALTER TABLE T945_Gleitzeitkonto ADD COLUMN IF NOT EXISTS T945_Tag numeric(18,4);
ALTER TABLE T945_Gleitzeitkonto ADD COLUMN IF NOT EXISTS T945_Stunde numeric(18,4);
ALTER TABLE T945_Gleitzeitkonto ADD COLUMN IF NOT EXISTS T945_Inaktiv integer DEFAULT 0;

-- Vacation accounts and kinds (kstf_T946Admin, kstf_T946List).
CREATE TABLE IF NOT EXISTS T946_Urlaubskonto (
  T946_FirmaNr varchar(10) NOT NULL,
  T946_PersNr integer NOT NULL,
  T946_Datum timestamp NOT NULL,
  T946_Ulart varchar(10) NOT NULL,
  T946_Kategorie varchar(10) NOT NULL,
  PRIMARY KEY (T946_FirmaNr, T946_PersNr, T946_Datum, T946_Ulart, T946_Kategorie)
);
ALTER TABLE T946_Urlaubskonto ADD COLUMN IF NOT EXISTS T946_Jahr integer;
ALTER TABLE T946_Urlaubskonto ADD COLUMN IF NOT EXISTS T946_Ultage numeric(18,4) DEFAULT 0;
ALTER TABLE T946_Urlaubskonto ADD COLUMN IF NOT EXISTS T946_UlStd numeric(18,4) DEFAULT 0;

CREATE TABLE IF NOT EXISTS T966_Urlaubsart (
  T966_FirmaNr varchar(10) NOT NULL,
  T966_Nr varchar(10) NOT NULL,
  PRIMARY KEY (T966_FirmaNr, T966_Nr)
);
ALTER TABLE T966_Urlaubsart ADD COLUMN IF NOT EXISTS T966_BuArt varchar(1);

-- Bookings, as the staff count of the licence check reads them (ISN_PersGet).
CREATE TABLE IF NOT EXISTS T951_Buchungsdaten (
  T951_FirmaNr varchar(10) NOT NULL,
  T951_DatumTS timestamp NOT NULL,
  T951_PersNr integer NOT NULL,
  PRIMARY KEY (T951_FirmaNr, T951_DatumTS, T951_PersNr)
);
ALTER TABLE T951_Buchungsdaten ADD COLUMN IF NOT EXISTS T951_TagId timestamp;
ALTER TABLE T951_Buchungsdaten ADD COLUMN IF NOT EXISTS T951_Satzart varchar(10);

-- Version rows; row PARAMS holds the licence marker in SVER_Nr and is only ever updated.
CREATE TABLE IF NOT EXISTS SVER_Version (
  SVER_Name varchar(50) NOT NULL,
  PRIMARY KEY (SVER_Name)
);
ALTER TABLE SVER_Version ADD COLUMN IF NOT EXISTS SVER_Nr varchar(50);
ALTER TABLE SVER_Version ADD COLUMN IF NOT EXISTS SVER_Update timestamp;
INSERT INTO SVER_Version (SVER_Name, SVER_Nr) VALUES ('PARAMS', '') ON CONFLICT (SVER_Name) DO NOTHING;

-- The staff numbers of a company with the given assignment ('' = all).
CREATE OR REPLACE FUNCTION kstf_T910Zuo(p_firmanr varchar, p_zuordnung varchar) RETURNS TABLE (PersNr integer)
LANGUAGE sql AS $$
  SELECT p.T910_Nr FROM T910_Personalliste p
  WHERE p.T910_FirmaNr = p_firmanr AND (coalesce(p_zuordnung, '') = '' OR p.T910_Zuordnung = p_zuordnung)
$$;

-- Vacation per active person of the year of p_datum: entitlement (kind 'S'), taken up to p_datum
-- and planned after it (kind 'B'), and the rest of all entries; categories 040 and 050 are left
-- out of all but the entitlement.
CREATE OR REPLACE FUNCTION kstf_T946Admin(p_firmanr varchar, p_datum date, p_zuordnung varchar)
RETURNS TABLE (T910_Nr integer, T910_Vorname varchar, T910_Name varchar, T910_Zuordnung varchar,
  T946V_Anspr numeric, T946V_AnsprStd numeric, T946V_Gen numeric, T946V_GenStd numeric,
  T946V_Gepl numeric, T946V_GeplStd numeric, T946V_Rest numeric, T946V_RestStd numeric)
LANGUAGE sql AS $$
  SELECT p.T910_Nr, p.T910_Vorname, p.T910_Name, p.T910_Zuordnung,
    sum(u.T946_Ultage) FILTER (WHERE a.T966_BuArt = 'S'),
    sum(u.T946_UlStd) FILTER (WHERE a.T966_BuArt = 'S'),
    sum(u.T946_Ultage) FILTER (WHERE a.T966_BuArt = 'B' AND u.T946_Kategorie NOT IN ('040', '050') AND u.T946_Datum <= p_datum),
    sum(u.T946_UlStd) FILTER (WHERE a.T966_BuArt = 'B' AND u.T946_Kategorie NOT IN ('040', '050') AND u.T946_Datum <= p_datum),
    sum(u.T946_Ultage) FILTER (WHERE a.T966_BuArt = 'B' AND u.T946_Kategorie NOT IN ('040', '050') AND u.T946_Datum > p_datum),
    sum(u.T946_UlStd) FILTER (WHERE a.T966_BuArt = 'B' AND u.T946_Kategorie NOT IN ('040', '050') AND u.T946_Datum > p_datum),
    sum(u.T946_Ultage) FILTER (WHERE u.T946_Kategorie NOT IN ('040', '050')),
    sum(u.T946_UlStd) FILTER (WHERE u.T946_Kategorie NOT IN ('040', '050'))
  FROM T910_Personalliste p
  LEFT JOIN T946_Urlaubskonto u ON u.T946_FirmaNr = p.T910_FirmaNr AND u.T946_PersNr = p.T910_Nr
    AND u.T946_Jahr = extract(year FROM p_datum)
  LEFT JOIN T966_Urlaubsart a ON a.T966_FirmaNr = u.T946_FirmaNr AND a.T966_Nr = u.T946_Ulart
  WHERE p.T910_FirmaNr = p_firmanr AND p.T910_Aktiv = 1
    AND (coalesce(p_zuordnung, '') = '' OR p.T910_Zuordnung = p_zuordnung)
  GROUP BY p.T910_Nr, p.T910_Vorname, p.T910_Name, p.T910_Zuordnung
$$;

-- The vacation entries of each person of a company (a person without entries once, empty).
CREATE OR REPLACE FUNCTION kstf_T946List(p_firmanr varchar)
RETURNS TABLE (T910_Nr integer, T910_Vorname varchar, T910_Name varchar, T910_Zuordnung varchar,
  T946_Jahr integer, T946_Datum timestamp, T946_Ulart varchar, T946_Kategorie varchar,
  T946_Ultage numeric, T946_UlStd numeric)
LANGUAGE sql AS $$
  SELECT p.T910_Nr, p.T910_Vorname, p.T910_Name, p.T910_Zuordnung,
    u.T946_Jahr, u.T946_Datum, u.T946_Ulart, u.T946_Kategorie, u.T946_Ultage, u.T946_UlStd
  FROM T910_Personalliste p
  LEFT JOIN T946_Urlaubskonto u ON u.T946_FirmaNr = p.T910_FirmaNr AND u.T946_PersNr = p.T910_Nr
  WHERE p.T910_FirmaNr = p_firmanr
  ORDER BY p.T910_Nr, u.T946_Datum
$$;
