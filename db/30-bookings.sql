-- Bookings, time accounts and the job protocol: the T951 bookings and their BDE buffer T951_BD1,
-- the day sums T952, dynamic breaks T939, flexitime T945, regular working time T949, the login log
-- SL90, the job protocol SL00/SL01, day sums TA52 and planning rows TA40; with the server routines
-- the code calls, in their plainest working form.
SET client_min_messages TO warning;
SET search_path TO dbo, public;

-- Bookings. Day columns (TagId) hold the day at midnight; the code writes '' into RundAnf/RundEnd.
CREATE TABLE IF NOT EXISTS T951_BD1 (
  T951_FirmaNr varchar(10) NOT NULL,
  T951_DatumTS timestamp NOT NULL,
  T951_PersNr integer NOT NULL,
  PRIMARY KEY (T951_FirmaNr, T951_DatumTS, T951_PersNr)
);
DO $$
DECLARE t text;
BEGIN
  FOREACH t IN ARRAY ARRAY['t951_buchungsdaten', 't951_bd1'] LOOP
    EXECUTE format($f$
      ALTER TABLE %I
        ADD COLUMN IF NOT EXISTS T951_TagId timestamp,
        ADD COLUMN IF NOT EXISTS T951_RundAnf varchar(20) DEFAULT '',
        ADD COLUMN IF NOT EXISTS T951_RundEnd varchar(20) DEFAULT '',
        ADD COLUMN IF NOT EXISTS T951_Satzart varchar(2) DEFAULT '',
        ADD COLUMN IF NOT EXISTS T951_Zeitart varchar(10) DEFAULT '',
        ADD COLUMN IF NOT EXISTS T951_Kst varchar(20) DEFAULT '',
        ADD COLUMN IF NOT EXISTS T951_Schicht integer DEFAULT 0,
        ADD COLUMN IF NOT EXISTS T951_Anfang timestamp,
        ADD COLUMN IF NOT EXISTS T951_Ende timestamp,
        ADD COLUMN IF NOT EXISTS T951_Pause numeric(18,4) DEFAULT 0,
        ADD COLUMN IF NOT EXISTS T951_PauseAbw numeric(18,4) DEFAULT 0,
        ADD COLUMN IF NOT EXISTS T951_IstZeit numeric(18,4) DEFAULT 0,
        ADD COLUMN IF NOT EXISTS T951_KorZeit numeric(18,4) DEFAULT 0,
        ADD COLUMN IF NOT EXISTS T951_Status varchar(10) DEFAULT '',
        ADD COLUMN IF NOT EXISTS T951_PruefStatus varchar(10) DEFAULT '',
        ADD COLUMN IF NOT EXISTS T951_Herkunft varchar(20) DEFAULT '',
        ADD COLUMN IF NOT EXISTS T951_Terminal varchar(64) DEFAULT '',
        ADD COLUMN IF NOT EXISTS T951_Bemerkung varchar(255) DEFAULT '',
        ADD COLUMN IF NOT EXISTS T951_AE varchar(10) DEFAULT '',
        ADD COLUMN IF NOT EXISTS T951_AEA integer DEFAULT 0,
        ADD COLUMN IF NOT EXISTS T951_AEE integer DEFAULT 0,
        ADD COLUMN IF NOT EXISTS T951_KGAuto integer DEFAULT 0,
        ADD COLUMN IF NOT EXISTS T951_ArbIst varchar(20) DEFAULT '',
        ADD COLUMN IF NOT EXISTS T951_RueckNr varchar(30) DEFAULT '',
        ADD COLUMN IF NOT EXISTS T951_IstMenge numeric(18,3) DEFAULT 0,
        ADD COLUMN IF NOT EXISTS T951_Taetigkeit varchar(20) DEFAULT '',
        ADD COLUMN IF NOT EXISTS T951_JobBegin timestamp,
        ADD COLUMN IF NOT EXISTS T951_Anlage timestamp,
        ADD COLUMN IF NOT EXISTS T951_Aenderung timestamp,
        ADD COLUMN IF NOT EXISTS T951_User varchar(20) DEFAULT ''$f$, t);
  END LOOP;
END $$;
ALTER TABLE T951_BD1 ADD COLUMN IF NOT EXISTS T951_T909Platz varchar(20) DEFAULT '';

-- Day sums of a person per time type: KalID is the day (YYYYMMDD), PerioID its month (YYYYMM).
CREATE TABLE IF NOT EXISTS T952_BuchungsdatenSum (
  T952_FirmaNr varchar(10) NOT NULL,
  T952_KalID varchar(10) NOT NULL,
  T952_PerioID varchar(6) NOT NULL,
  T952_PersNr integer NOT NULL,
  T952_Zeitart varchar(10) NOT NULL,
  PRIMARY KEY (T952_FirmaNr, T952_KalID, T952_PerioID, T952_PersNr, T952_Zeitart)
);
ALTER TABLE T952_BuchungsdatenSum
  ADD COLUMN IF NOT EXISTS T952_Datum timestamp,
  ADD COLUMN IF NOT EXISTS T952_Anzahl integer DEFAULT 0,
  ADD COLUMN IF NOT EXISTS T952_IstZeit numeric(18,4) DEFAULT 0,
  ADD COLUMN IF NOT EXISTS T952_KorZeit numeric(18,4) DEFAULT 0,
  ADD COLUMN IF NOT EXISTS T952_Aenderung timestamp;

-- Rebuilds the day sums of a person from the day's bookings (article lines N left out).
CREATE OR REPLACE FUNCTION kspr_T951_T952(p_firma varchar, p_tagid timestamp, p_persnr bigint)
RETURNS void LANGUAGE sql AS $$
  DELETE FROM T952_BuchungsdatenSum
   WHERE T952_FirmaNr = p_firma AND T952_KalID = to_char(p_tagid, 'YYYYMMDD') AND T952_PersNr = p_persnr;
  INSERT INTO T952_BuchungsdatenSum (T952_FirmaNr, T952_KalID, T952_PerioID, T952_PersNr, T952_Zeitart,
                                     T952_Datum, T952_Anzahl, T952_IstZeit, T952_KorZeit, T952_Aenderung)
  SELECT p_firma, to_char(p_tagid, 'YYYYMMDD'), to_char(p_tagid, 'YYYYMM'), p_persnr, coalesce(T951_Zeitart, ''),
         date_trunc('day', p_tagid), count(*), coalesce(sum(T951_IstZeit), 0), coalesce(sum(T951_KorZeit), 0), localtimestamp
    FROM T951_Buchungsdaten
   WHERE T951_FirmaNr = p_firma AND T951_PersNr = p_persnr AND T951_TagId = date_trunc('day', p_tagid)
     AND T951_Satzart <> 'N'
   GROUP BY coalesce(T951_Zeitart, '');
$$;

-- After a booking is written: a booking written without a Satzart (T951_KGAuto = 1) becomes G when the
-- person's last earlier booking of that day is K or A, else K; then the day sums are rebuilt.
CREATE OR REPLACE FUNCTION kspr_T951_MKG(p_firma varchar, p_datumts timestamp, p_tagid timestamp, p_persnr bigint,
  p_kst varchar, p_arbplatz varchar, p_satzart varchar, p_zeitart varchar, p_terminal varchar, p_herkunft varchar)
RETURNS void LANGUAGE sql AS $$
  UPDATE T951_Buchungsdaten b
     SET T951_Satzart = CASE WHEN (SELECT p.T951_Satzart FROM T951_Buchungsdaten p
                                    WHERE p.T951_FirmaNr = p_firma AND p.T951_PersNr = p_persnr
                                      AND p.T951_TagId = b.T951_TagId AND p.T951_DatumTS < p_datumts
                                      AND p.T951_Satzart IN ('K', 'G', 'A')
                                    ORDER BY p.T951_DatumTS DESC LIMIT 1) IN ('K', 'A') THEN 'G' ELSE 'K' END
   WHERE coalesce(p_satzart, '') = '' AND b.T951_FirmaNr = p_firma AND b.T951_PersNr = p_persnr
     AND b.T951_DatumTS = p_datumts AND coalesce(b.T951_Satzart, '') = '';
  SELECT kspr_T951_T952(p_firma, p_tagid, p_persnr);
$$;

-- The BDE booking buffer: one booking as the terminal sent it.
CREATE OR REPLACE FUNCTION kspr_T951BD1InsertN(p_firma varchar, p_datumts timestamp, p_tagid timestamp, p_persnr bigint,
  p_satzart varchar, p_zeitart varchar, p_kst varchar, p_status varchar, p_herkunft varchar, p_terminal varchar,
  p_kgauto integer, p_arbplatz varchar, p_ruecknr varchar, p_mengeist numeric, p_ta29nr varchar, p_t909platz varchar,
  p_erfass varchar)
RETURNS void LANGUAGE sql AS $$
  INSERT INTO T951_BD1 (T951_FirmaNr, T951_DatumTS, T951_PersNr, T951_TagId, T951_Satzart, T951_Zeitart, T951_Kst,
                        T951_Status, T951_Herkunft, T951_Terminal, T951_KGAuto, T951_ArbIst, T951_RueckNr,
                        T951_IstMenge, T951_Taetigkeit, T951_T909Platz, T951_Anlage, T951_Aenderung, T951_User)
  VALUES (p_firma, p_datumts, p_persnr, date_trunc('day', p_tagid), p_satzart, p_zeitart, p_kst, p_status, p_herkunft,
          p_terminal, p_kgauto, p_arbplatz, p_ruecknr, p_mengeist, p_ta29nr, p_t909platz, localtimestamp, localtimestamp,
          p_erfass);
$$;
CREATE OR REPLACE FUNCTION kspr_T951BD1Insert(p_firma varchar, p_datumts timestamp, p_tagid timestamp, p_persnr bigint,
  p_satzart varchar, p_zeitart varchar, p_kst varchar, p_status varchar, p_herkunft varchar, p_terminal varchar,
  p_kgauto integer, p_arbplatz varchar, p_ruecknr varchar, p_mengeist numeric, p_ta29nr varchar, p_erfass varchar)
RETURNS void LANGUAGE sql AS $$
  SELECT kspr_T951BD1InsertN(p_firma, p_datumts, p_tagid, p_persnr, p_satzart, p_zeitart, p_kst, p_status, p_herkunft,
                             p_terminal, p_kgauto, p_arbplatz, p_ruecknr, p_mengeist, p_ta29nr, '', p_erfass);
$$;

-- The person's bookings before a time, newest first, article lines N included (the 20 newest).
CREATE OR REPLACE FUNCTION kstf_T951LastSAInfo(p_firma varchar, p_persnr bigint, p_ts timestamp)
RETURNS SETOF T951_Buchungsdaten LANGUAGE sql AS $$
  SELECT * FROM T951_Buchungsdaten
   WHERE T951_FirmaNr = p_firma AND T951_PersNr = p_persnr AND T951_DatumTS < p_ts
   ORDER BY T951_DatumTS DESC LIMIT 20;
$$;

-- Number of K and G bookings of a person on a day in the BDE buffer.
CREATE OR REPLACE FUNCTION T951BD1KGCount(p_firma varchar, p_persnr bigint, p_tagid timestamp)
RETURNS TABLE (cnt bigint) LANGUAGE sql AS $$
  SELECT count(*) FROM T951_BD1
   WHERE T951_FirmaNr = p_firma AND T951_PersNr = p_persnr AND T951_TagId = date_trunc('day', p_tagid)
     AND T951_Satzart IN ('K', 'G');
$$;

-- Job protocol: a header per run (SL00_Log = 1 for the log variant) and its steps.
CREATE TABLE IF NOT EXISTS SL00_Protokoll (
  SL00_RefId integer GENERATED BY DEFAULT AS IDENTITY,
  PRIMARY KEY (SL00_RefId)
);
ALTER TABLE SL00_Protokoll
  ADD COLUMN IF NOT EXISTS SL00_Log integer DEFAULT 0,
  ADD COLUMN IF NOT EXISTS SL00_Name varchar(100) DEFAULT '',
  ADD COLUMN IF NOT EXISTS SL00_Bez varchar(255) DEFAULT '',
  ADD COLUMN IF NOT EXISTS SL00_Host varchar(100) DEFAULT '',
  ADD COLUMN IF NOT EXISTS SL00_Plan integer DEFAULT 0,
  ADD COLUMN IF NOT EXISTS SL00_Real integer DEFAULT 0,
  ADD COLUMN IF NOT EXISTS SL00_Step integer DEFAULT 0,
  ADD COLUMN IF NOT EXISTS SL00_Status integer DEFAULT 0,
  ADD COLUMN IF NOT EXISTS SL00_Error integer DEFAULT 0,
  ADD COLUMN IF NOT EXISTS SL00_Start timestamp,
  ADD COLUMN IF NOT EXISTS SL00_Aenderung timestamp,
  ADD COLUMN IF NOT EXISTS SL00_Ende timestamp;
CREATE TABLE IF NOT EXISTS SL01_Schritte (
  SL01_RefId integer NOT NULL,
  SL01_LfdNr integer NOT NULL,
  PRIMARY KEY (SL01_RefId, SL01_LfdNr)
);
ALTER TABLE SL01_Schritte
  ADD COLUMN IF NOT EXISTS SL01_Name varchar(100) DEFAULT '',
  ADD COLUMN IF NOT EXISTS SL01_Bez varchar(255) DEFAULT '',
  ADD COLUMN IF NOT EXISTS SL01_Plan integer DEFAULT 0,
  ADD COLUMN IF NOT EXISTS SL01_Real integer DEFAULT 0,
  ADD COLUMN IF NOT EXISTS SL01_Status integer DEFAULT 0,
  ADD COLUMN IF NOT EXISTS SL01_Error integer DEFAULT 0,
  ADD COLUMN IF NOT EXISTS SL01_Start timestamp,
  ADD COLUMN IF NOT EXISTS SL01_Aenderung timestamp,
  ADD COLUMN IF NOT EXISTS SL01_Ende timestamp;

CREATE OR REPLACE FUNCTION kspr_SL00Insert(p_name varchar, p_bez varchar, p_host varchar, p_plan integer)
RETURNS integer LANGUAGE sql AS $$
  INSERT INTO SL00_Protokoll (SL00_Log, SL00_Name, SL00_Bez, SL00_Host, SL00_Plan, SL00_Start, SL00_Aenderung)
  VALUES (0, p_name, p_bez, p_host, p_plan, localtimestamp, localtimestamp) RETURNING SL00_RefId;
$$;
CREATE OR REPLACE FUNCTION kspr_SL00LogInsert(p_name varchar, p_bez varchar, p_host varchar, p_plan integer)
RETURNS integer LANGUAGE sql AS $$
  INSERT INTO SL00_Protokoll (SL00_Log, SL00_Name, SL00_Bez, SL00_Host, SL00_Plan, SL00_Start, SL00_Aenderung)
  VALUES (1, p_name, p_bez, p_host, p_plan, localtimestamp, localtimestamp) RETURNING SL00_RefId;
$$;
CREATE OR REPLACE FUNCTION kspr_SL00NextStep(p_id bigint, p_real integer, p_step integer, p_status integer, p_error integer)
RETURNS void LANGUAGE sql AS $$
  UPDATE SL00_Protokoll SET SL00_Real = p_real, SL00_Step = p_step, SL00_Status = p_status, SL00_Error = p_error,
                            SL00_Aenderung = localtimestamp
   WHERE SL00_RefId = p_id;
$$;
CREATE OR REPLACE FUNCTION kspr_SL00LogNextStep(p_id bigint, p_real integer, p_step integer, p_status integer, p_error integer)
RETURNS void LANGUAGE sql AS $$
  SELECT kspr_SL00NextStep(p_id, p_real, p_step, p_status, p_error);
$$;
CREATE OR REPLACE FUNCTION kspr_SL00Finish(p_id bigint, p_real integer, p_status integer)
RETURNS void LANGUAGE sql AS $$
  UPDATE SL00_Protokoll SET SL00_Real = p_real, SL00_Status = p_status, SL00_Aenderung = localtimestamp,
                            SL00_Ende = localtimestamp
   WHERE SL00_RefId = p_id;
$$;
CREATE OR REPLACE FUNCTION kspr_SL00LogFinish(p_id bigint, p_real integer, p_status integer)
RETURNS void LANGUAGE sql AS $$
  SELECT kspr_SL00Finish(p_id, p_real, p_status);
$$;
CREATE OR REPLACE FUNCTION kspr_SL01Insert(p_refid bigint, p_lfdnr integer, p_name varchar, p_bez varchar, p_plan integer)
RETURNS void LANGUAGE sql AS $$
  INSERT INTO SL01_Schritte (SL01_RefId, SL01_LfdNr, SL01_Name, SL01_Bez, SL01_Plan, SL01_Start, SL01_Aenderung)
  VALUES (p_refid, p_lfdnr, p_name, p_bez, p_plan, localtimestamp, localtimestamp);
$$;
CREATE OR REPLACE FUNCTION kspr_SL01NextStep(p_refid bigint, p_lfdnr integer, p_real integer, p_status integer)
RETURNS void LANGUAGE sql AS $$
  UPDATE SL01_Schritte SET SL01_Real = p_real, SL01_Status = p_status, SL01_Aenderung = localtimestamp
   WHERE SL01_RefId = p_refid AND SL01_LfdNr = p_lfdnr;
$$;
CREATE OR REPLACE FUNCTION kspr_SL01Finish(p_refid bigint, p_lfdnr integer, p_real integer, p_status integer, p_error integer)
RETURNS void LANGUAGE sql AS $$
  UPDATE SL01_Schritte SET SL01_Real = p_real, SL01_Status = p_status, SL01_Error = p_error,
                           SL01_Aenderung = localtimestamp, SL01_Ende = localtimestamp
   WHERE SL01_RefId = p_refid AND SL01_LfdNr = p_lfdnr;
$$;

-- Login log.
CREATE TABLE IF NOT EXISTS SL90_Login (
  SL90_FirmaNr varchar(10) NOT NULL,
  SL90_BenId varchar(50) NOT NULL,
  SL90_Client varchar(100) NOT NULL,
  SL90_Datum timestamp NOT NULL,
  SL90_Vorgang varchar(100) NOT NULL,
  PRIMARY KEY (SL90_FirmaNr, SL90_BenId, SL90_Client, SL90_Datum, SL90_Vorgang)
);
ALTER TABLE SL90_Login
  ADD COLUMN IF NOT EXISTS SL90_TagId timestamp,
  ADD COLUMN IF NOT EXISTS SL90_PersNr integer DEFAULT 0,
  ADD COLUMN IF NOT EXISTS SL90_Typ varchar(50) DEFAULT '',
  ADD COLUMN IF NOT EXISTS SL90_Version varchar(100) DEFAULT '',
  ADD COLUMN IF NOT EXISTS SL90_Anlage timestamp,
  ADD COLUMN IF NOT EXISTS SL90_Aenderung timestamp,
  ADD COLUMN IF NOT EXISTS SL90_User varchar(50) DEFAULT '';

-- Dynamic breaks: several a day, told apart by T939_DatumTS.
CREATE TABLE IF NOT EXISTS T939_PauseDyn (
  T939_FirmaNr varchar(10) NOT NULL,
  T939_Datum timestamp NOT NULL,
  T939_PersNr integer NOT NULL,
  T939_DatumTS timestamp NOT NULL,
  PRIMARY KEY (T939_FirmaNr, T939_Datum, T939_PersNr, T939_DatumTS)
);
ALTER TABLE T939_PauseDyn
  ADD COLUMN IF NOT EXISTS T939_Anfang timestamp,
  ADD COLUMN IF NOT EXISTS T939_Ende timestamp,
  ADD COLUMN IF NOT EXISTS T939_Dauer numeric(18,4) DEFAULT 0,
  ADD COLUMN IF NOT EXISTS T939_DauerDef numeric(18,4) DEFAULT 0,
  ADD COLUMN IF NOT EXISTS T939_Aktiv integer DEFAULT 1,
  ADD COLUMN IF NOT EXISTS T939_Part integer DEFAULT 0,
  ADD COLUMN IF NOT EXISTS T939_PZMId integer DEFAULT 0,
  ADD COLUMN IF NOT EXISTS T939_Bez varchar(100) DEFAULT '',
  ADD COLUMN IF NOT EXISTS T939_Bem varchar(255) DEFAULT '',
  ADD COLUMN IF NOT EXISTS T939_PCon varchar(100) DEFAULT '',
  ADD COLUMN IF NOT EXISTS T939_AE varchar(10) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS T939_Anlage timestamp,
  ADD COLUMN IF NOT EXISTS T939_Aenderung timestamp,
  ADD COLUMN IF NOT EXISTS T939_User varchar(50) DEFAULT '';

-- Flexitime account and regular working time.
ALTER TABLE T945_Gleitzeitkonto
  ADD COLUMN IF NOT EXISTS T945_Tag numeric(18,4) DEFAULT 0,
  ADD COLUMN IF NOT EXISTS T945_Stunde numeric(18,4) DEFAULT 0,
  ADD COLUMN IF NOT EXISTS T945_Buart varchar(10) DEFAULT '',
  ADD COLUMN IF NOT EXISTS T945_Vorgang varchar(20) DEFAULT '',
  ADD COLUMN IF NOT EXISTS T945_Bem varchar(255) DEFAULT '',
  ADD COLUMN IF NOT EXISTS T945_Man varchar(10) DEFAULT '';
CREATE TABLE IF NOT EXISTS T949_RegelAz (
  T949_FirmaNr varchar(10) NOT NULL,
  T949_PersNr integer NOT NULL,
  T949_Periode varchar(10) NOT NULL,
  PRIMARY KEY (T949_FirmaNr, T949_PersNr, T949_Periode)
);
ALTER TABLE T949_RegelAz
  ADD COLUMN IF NOT EXISTS T949_RegelAz numeric(18,4) DEFAULT 0,
  ADD COLUMN IF NOT EXISTS T949_AE varchar(10) DEFAULT '',
  ADD COLUMN IF NOT EXISTS T949_Anlage timestamp,
  ADD COLUMN IF NOT EXISTS T949_Aenderung timestamp,
  ADD COLUMN IF NOT EXISTS T949_User varchar(50) DEFAULT '';

-- Order time sums of a day and planning rows.
CREATE TABLE IF NOT EXISTS TA52_ZeitSum (
  TA52_FirmaNr varchar(10) NOT NULL,
  TA52_Datum timestamp NOT NULL,
  TA52_PersNr integer NOT NULL,
  PRIMARY KEY (TA52_FirmaNr, TA52_Datum, TA52_PersNr)
);
ALTER TABLE TA52_ZeitSum
  ADD COLUMN IF NOT EXISTS TA52_Soll_TE numeric(18,4) DEFAULT 0,
  ADD COLUMN IF NOT EXISTS TA52_Soll_TR numeric(18,4) DEFAULT 0,
  ADD COLUMN IF NOT EXISTS TA52_Soll_Zus numeric(18,4) DEFAULT 0,
  ADD COLUMN IF NOT EXISTS TA52_Soll_Abs numeric(18,4) DEFAULT 0,
  ADD COLUMN IF NOT EXISTS TA52_Ist_Akk numeric(18,4) DEFAULT 0,
  ADD COLUMN IF NOT EXISTS TA52_Ist_EA numeric(18,4) DEFAULT 0,
  ADD COLUMN IF NOT EXISTS TA52_Ist_GK numeric(18,4) DEFAULT 0,
  ADD COLUMN IF NOT EXISTS TA52_Ist_ZL numeric(18,4) DEFAULT 0,
  ADD COLUMN IF NOT EXISTS TA52_ZeitGrad numeric(18,4) DEFAULT 0,
  ADD COLUMN IF NOT EXISTS TA52_Zeitsumme numeric(18,4) DEFAULT 0,
  ADD COLUMN IF NOT EXISTS TA52_Bem varchar(255) DEFAULT '',
  ADD COLUMN IF NOT EXISTS TA52_Herkunft varchar(20) DEFAULT '',
  ADD COLUMN IF NOT EXISTS TA52_Anlage timestamp,
  ADD COLUMN IF NOT EXISTS TA52_Aenderung timestamp,
  ADD COLUMN IF NOT EXISTS TA52_User varchar(50) DEFAULT '';
CREATE TABLE IF NOT EXISTS TA40_Planung_01 (
  TA40_FirmaNr varchar(10) NOT NULL,
  TA40_Datum timestamp NOT NULL,
  TA40_Schicht varchar(10) NOT NULL,
  TA40_ArbMasch varchar(20) NOT NULL,
  TA40_Nr integer NOT NULL,
  TA40_Typ varchar(10) NOT NULL,
  PRIMARY KEY (TA40_FirmaNr, TA40_Datum, TA40_Schicht, TA40_ArbMasch, TA40_Nr, TA40_Typ)
);
ALTER TABLE TA40_Planung_01 ADD COLUMN IF NOT EXISTS TA40_Bem varchar(255) DEFAULT '';

-- What the booking jobs read of the order entries and the calendar.
CREATE TABLE IF NOT EXISTS TA50_FAErfassung (
  TA50_FirmaNr varchar(10) NOT NULL,
  TA50_DatumTS timestamp NOT NULL,
  TA50_BelegNr varchar(30) NOT NULL,
  PRIMARY KEY (TA50_FirmaNr, TA50_DatumTS, TA50_BelegNr)
);
ALTER TABLE TA50_FAErfassung
  ADD COLUMN IF NOT EXISTS TA50_PersNr integer DEFAULT 0,
  ADD COLUMN IF NOT EXISTS TA50_TagId timestamp;
ALTER TABLE T940_Kalender
  ADD COLUMN IF NOT EXISTS T940_Nr integer DEFAULT 0,
  ADD COLUMN IF NOT EXISTS T940_PruefStatus varchar(10) DEFAULT '';
