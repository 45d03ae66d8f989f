-- The start of the ksmaster schema (PostgreSQL standing in for the database server): what the
-- library's start and core read, the global parameters, the logbook and the counters.
SET client_min_messages TO warning;
SET search_path TO dbo, public;

CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql AS $$ SELECT localtimestamp $$;

CREATE TABLE T900_GlobalParam (
  T900_FirmaNr varchar(10) NOT NULL,
  T900_FieldName varchar(50) NOT NULL,
  T900_Value varchar(255),
  T900_Par01 varchar(255),
  PRIMARY KEY (T900_FirmaNr, T900_FieldName)
);

CREATE FUNCTION ksfc_T900GetValue(p_firmanr varchar, p_name varchar) RETURNS varchar LANGUAGE sql AS $$
  SELECT T900_Value FROM T900_GlobalParam WHERE T900_FirmaNr = p_firmanr AND T900_FieldName = p_name
$$;

CREATE TABLE S000_Counter (
  S000_FirmaNr varchar(10) NOT NULL,
  S000_Typ varchar(20) NOT NULL,
  S000_Cnt integer NOT NULL DEFAULT 0,
  PRIMARY KEY (S000_FirmaNr, S000_Typ)
);

-- The next number of a counter; a counter that does not exist yet starts at 1.
CREATE FUNCTION kspr_Getcounter(p_firmanr varchar, p_typ varchar) RETURNS integer LANGUAGE sql AS $$
  INSERT INTO S000_Counter (S000_FirmaNr, S000_Typ, S000_Cnt) VALUES (p_firmanr, p_typ, 1)
  ON CONFLICT (S000_FirmaNr, S000_Typ) DO UPDATE SET S000_Cnt = S000_Counter.S000_Cnt + 1
  RETURNING S000_Cnt
$$;

CREATE TABLE S995_Logbuch (
  S995_FirmaNr varchar(10) NOT NULL,
  S995_BenId varchar(50) NOT NULL,
  S995_Client varchar(100) NOT NULL,
  S995_Datum timestamp NOT NULL,
  S995_Typ varchar(20),
  S995_Aktion varchar(100),
  S995_Key varchar(255),
  S995_Text text,
  S995_DatumImport varchar(50),
  PRIMARY KEY (S995_FirmaNr, S995_BenId, S995_Client, S995_Datum)
);

CREATE TABLE T910_Personalliste (
  T910_FirmaNr varchar(10) NOT NULL,
  T910_Nr integer NOT NULL,
  T910_Name varchar(50),
  T910_Vorname varchar(50),
  T910_Zuordnung varchar(50) DEFAULT '',
  T910_GlKontoTyp varchar(10) DEFAULT '0',
  T910_Aktiv integer DEFAULT 1,
  PRIMARY KEY (T910_FirmaNr, T910_Nr)
);
