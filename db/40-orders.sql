-- Orders: transport orders and their colli (TA01, TA02, TA03), production orders (TA05), operation
-- steps in three tables (TA06_FAD1/2/3), surcharges (TA07), order variables (TA08), articles (TA20),
-- and the server routines over the steps.
SET client_min_messages TO warning;
SET search_path TO dbo, public;

-- Transport order header. The delivery date comes from the field set as text, '' by default.
CREATE TABLE IF NOT EXISTS TA01_AUK0 (
  TA01_FirmaNr varchar(10) NOT NULL,
  TA01_KD_AufNR varchar(30) NOT NULL,
  PRIMARY KEY (TA01_FirmaNr, TA01_KD_AufNR)
);
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Kom varchar(50) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Auft_Art varchar(10) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Debitor varchar(30) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Lief_Dat varchar(20) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Lief_Adr integer DEFAULT 0;
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Volumen numeric(18,4) DEFAULT 0;
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_TourRichtung varchar(20) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_TourNummer varchar(20) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Lief_Name varchar(100) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Lief_Ort varchar(100) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Lief_Strasse varchar(100) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Lief_Land varchar(50) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Lief_Tel varchar(50) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_AbladeNr varchar(20) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Gewicht numeric(18,4) DEFAULT 0;
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_ColliAnzahl integer DEFAULT 0;
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Freigabe integer DEFAULT 0;
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Auf_Stat varchar(4) DEFAULT '0';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Sys_Stat varchar(4) DEFAULT '0';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Status varchar(4) DEFAULT '0';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Lagerplatz varchar(30) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Wagennr varchar(30) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Schleuse01 varchar(20) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Schleuse02 varchar(20) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Schleuse03 varchar(20) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Schleuse04 varchar(20) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Schleuse05 varchar(20) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Istzeit numeric(18,4) DEFAULT 0;
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_LiefKW integer DEFAULT 0;
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_KdBesch varchar(255) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_TourBesch varchar(255) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Pulknr varchar(30) DEFAULT '';
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Anlage timestamp;
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_Aenderung timestamp;
ALTER TABLE TA01_AUK0 ADD COLUMN IF NOT EXISTS TA01_User varchar(20) DEFAULT '';

-- Colli of a transport order; a scan moves TA02_Auf_Stat from '0' to '3'.
CREATE TABLE IF NOT EXISTS TA02_Colli (
  TA02_FirmaNr varchar(10) NOT NULL,
  TA02_Nr varchar(30) NOT NULL,
  TA02_FA_AgNr varchar(10) NOT NULL,
  PRIMARY KEY (TA02_FirmaNr, TA02_Nr, TA02_FA_AgNr)
);
ALTER TABLE TA02_Colli ADD COLUMN IF NOT EXISTS TA02_FA_Nr varchar(30) DEFAULT '';
ALTER TABLE TA02_Colli ADD COLUMN IF NOT EXISTS TA02_KD_AufNr varchar(30) DEFAULT '';
ALTER TABLE TA02_Colli ADD COLUMN IF NOT EXISTS TA02_ArtikelNr varchar(50) DEFAULT '';
ALTER TABLE TA02_Colli ADD COLUMN IF NOT EXISTS TA02_Bez varchar(100) DEFAULT '';
ALTER TABLE TA02_Colli ADD COLUMN IF NOT EXISTS TA02_Liefertermin timestamp;
ALTER TABLE TA02_Colli ADD COLUMN IF NOT EXISTS TA02_Volumen numeric(18,4) DEFAULT 0;
ALTER TABLE TA02_Colli ADD COLUMN IF NOT EXISTS TA02_Gewicht numeric(18,4) DEFAULT 0;
ALTER TABLE TA02_Colli ADD COLUMN IF NOT EXISTS TA02_PersNr integer DEFAULT 0;
ALTER TABLE TA02_Colli ADD COLUMN IF NOT EXISTS TA02_DatumTS timestamp;
ALTER TABLE TA02_Colli ADD COLUMN IF NOT EXISTS TA02_Stellplatz varchar(30) DEFAULT '';
ALTER TABLE TA02_Colli ADD COLUMN IF NOT EXISTS TA02_LinkNr varchar(30) DEFAULT '';
ALTER TABLE TA02_Colli ADD COLUMN IF NOT EXISTS TA02_Auf_Stat varchar(4) DEFAULT '0';
ALTER TABLE TA02_Colli ADD COLUMN IF NOT EXISTS TA02_Sys_Stat varchar(4) DEFAULT '0';
ALTER TABLE TA02_Colli ADD COLUMN IF NOT EXISTS TA02_Herkunft varchar(32) DEFAULT '';
ALTER TABLE TA02_Colli ADD COLUMN IF NOT EXISTS TA02_Menge numeric(18,4) DEFAULT 1;
ALTER TABLE TA02_Colli ADD COLUMN IF NOT EXISTS TA02_Anlage timestamp;
ALTER TABLE TA02_Colli ADD COLUMN IF NOT EXISTS TA02_Aenderung timestamp;
ALTER TABLE TA02_Colli ADD COLUMN IF NOT EXISTS TA02_User varchar(20) DEFAULT '';

-- Loading gates of an order.
CREATE TABLE IF NOT EXISTS TA03_FAS01 (
  TA03_FirmaNr varchar(10) NOT NULL,
  TA03_FA_Nr varchar(30) NOT NULL,
  TA03_Schleuse integer NOT NULL,
  PRIMARY KEY (TA03_FirmaNr, TA03_FA_Nr, TA03_Schleuse)
);
ALTER TABLE TA03_FAS01 ADD COLUMN IF NOT EXISTS TA03_Auf_Stat varchar(4) DEFAULT '0';
ALTER TABLE TA03_FAS01 ADD COLUMN IF NOT EXISTS TA03_Anlage timestamp;
ALTER TABLE TA03_FAS01 ADD COLUMN IF NOT EXISTS TA03_Aenderung timestamp;
ALTER TABLE TA03_FAS01 ADD COLUMN IF NOT EXISTS TA03_User varchar(20) DEFAULT '';

-- Production order header.
CREATE TABLE IF NOT EXISTS TA05_FAK1 (
  TA05_FirmaNr varchar(10) NOT NULL,
  TA05_FA_Nr varchar(30) NOT NULL,
  PRIMARY KEY (TA05_FirmaNr, TA05_FA_Nr)
);
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_KD_AufNr varchar(30) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_AufArt varchar(10) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_ArtikelNr varchar(50) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_ArtikelBez varchar(100) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Mass01 numeric(18,4) DEFAULT 0;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Mass02 numeric(18,4) DEFAULT 0;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Mass03 numeric(18,4) DEFAULT 0;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Volumen numeric(18,4) DEFAULT 0;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Fronten integer DEFAULT 0;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Schub integer DEFAULT 0;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Merkm_Id integer DEFAULT 0;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Modell varchar(50) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_MasterAufNr varchar(30) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_MasterArtikel varchar(50) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_PulkNr varchar(30) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_QS_Kn varchar(10) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_StartTermin timestamp;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_EndTermin timestamp;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_MengeIst numeric(18,4) DEFAULT 0;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_MengeAus numeric(18,4) DEFAULT 0;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Prio numeric(18,4) DEFAULT 0;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_DispoSerienNr varchar(30) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_ZeichnungsNr varchar(50) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Text01 varchar(255) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Text02 varchar(255) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Text03 varchar(255) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Text04 varchar(255) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Text05 varchar(255) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_StrSort_01 varchar(50) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_StrSort_02 varchar(50) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_IntSort_01 integer DEFAULT 0;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_IntSort_02 integer DEFAULT 0;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Freigabe integer DEFAULT 0;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Auf_Stat varchar(4) DEFAULT '0';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Sys_Stat varchar(4) DEFAULT '0';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Status varchar(4) DEFAULT '0';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Tournummer varchar(20) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_LagerPlatz varchar(30) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_WagenNr varchar(30) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Istzeit numeric(18,4) DEFAULT 0;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Preis numeric(18,4) DEFAULT 0;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Herkunft varchar(32) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Klasse varchar(10) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_AfPlan varchar(30) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_AfPlanFT varchar(30) DEFAULT '';
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_QM numeric(18,4) DEFAULT 0;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Menge numeric(18,4) DEFAULT 0;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Anlage timestamp;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_Aenderung timestamp;
ALTER TABLE TA05_FAK1 ADD COLUMN IF NOT EXISTS TA05_User varchar(20) DEFAULT '';

-- Operation steps: FAD1 holds the whole step; FAD2 (status and quantities) and FAD3 (persons,
-- times, planning) hold its parts by document number. The planned dates come from the field sets
-- as text, '' by default. FAD3 has neither TA06_FA_Nr nor TA06_Auf_Stat: the code names them
-- unqualified over FAD2 joined with FAD3.
CREATE TABLE IF NOT EXISTS TA06_FAD1 (
  TA06_FirmaNr varchar(10) NOT NULL,
  TA06_FA_Nr varchar(30) NOT NULL,
  TA06_FA_AgNr varchar(10) NOT NULL,
  TA06_FA_Sort varchar(10) NOT NULL,
  PRIMARY KEY (TA06_FirmaNr, TA06_FA_Nr, TA06_FA_AgNr, TA06_FA_Sort)
);
CREATE TABLE IF NOT EXISTS TA06_FAD2 (
  TA06_FirmaNr varchar(10) NOT NULL,
  TA06_BelegNr varchar(30) NOT NULL,
  PRIMARY KEY (TA06_FirmaNr, TA06_BelegNr)
);
CREATE TABLE IF NOT EXISTS TA06_FAD3 (
  TA06_FirmaNr varchar(10) NOT NULL,
  TA06_BelegNr varchar(30) NOT NULL,
  PRIMARY KEY (TA06_FirmaNr, TA06_BelegNr)
);
DO $$
DECLARE
  c text[];
  -- column, type, in FAD1, in FAD2, in FAD3
  cols text[][] := ARRAY[
    ['TA06_BelegNr','varchar(30)','1','0','0'],
    ['TA06_FA_Nr','varchar(30)','0','1','0'],
    ['TA06_FA_AgNr','varchar(10)','0','1','0'],
    ['TA06_FA_Sort','varchar(10)','0','1','0'],
    ['TA06_FA_Art','varchar(10)','1','1','0'],
    ['TA06_AgBez','varchar(100)','1','1','0'],
    ['TA06_Kommentar','varchar(255)','1','0','1'],
    ['TA06_ErpNr','varchar(50)','1','1','0'],
    ['TA06_ErpNr1','varchar(50)','1','0','1'],
    ['TA06_ErpNr2','varchar(50)','1','0','1'],
    ['TA06_Platz_Soll','varchar(30)','1','1','0'],
    ['TA06_Platz_Ist','varchar(30)','1','1','0'],
    ['TA06_StartTerm_Plan','varchar(20)','1','0','1'],
    ['TA06_EndTerm_Plan','varchar(20)','1','0','1'],
    ['TA06_GruppeNr','varchar(30)','1','0','1'],
    ['TA06_ArtikelNr','varchar(50)','1','0','1'],
    ['TA06_Var1','varchar(50)','1','0','1'],
    ['TA06_Var1Bez','varchar(100)','1','0','1'],
    ['TA06_RueckArt','varchar(10)','1','1','0'],
    ['TA06_MeEinheit','varchar(10)','1','0','1'],
    ['TA06_MeFaktor','numeric(18,4)','1','1','0'],
    ['TA06_Soll_Me','numeric(18,4)','1','1','0'],
    ['TA06_Soll_ME_MinPro','numeric(18,4)','1','0','1'],
    ['TA06_Soll_ME_Plus','numeric(18,4)','1','0','1'],
    ['TA06_Ist_Me','numeric(18,4)','1','1','0'],
    ['TA06_Ist_Me_Gut','numeric(18,4)','1','1','0'],
    ['TA06_Ist_Me_Aus','numeric(18,4)','1','1','0'],
    ['TA06_Ist_PersNr','integer','1','0','1'],
    ['TA06_ZusArt','varchar(10)','1','0','1'],
    ['TA06_TE_Soll','numeric(18,4)','1','1','0'],
    ['TA06_TE','numeric(18,4)','1','1','0'],
    ['TA06_TEZB','numeric(18,4)','1','1','0'],
    ['TA06_TE1','numeric(18,4)','1','1','0'],
    ['TA06_TR','numeric(18,4)','1','1','0'],
    ['TA06_TRZB','numeric(18,4)','1','1','0'],
    ['TA06_TR1','numeric(18,4)','1','1','0'],
    ['TA06_TE2','numeric(18,4)','1','0','1'],
    ['TA06_TE2ZB','numeric(18,4)','1','0','1'],
    ['TA06_TE2_Soll','numeric(18,4)','1','0','1'],
    ['TA06_TrGrWechsel','varchar(30)','1','0','1'],
    ['TA06_TRGrNR','varchar(30)','1','0','1'],
    ['TA06_ZyklZeit','numeric(18,4)','1','0','1'],
    ['TA06_QsKN','varchar(10)','1','1','0'],
    ['TA06_WerkzeugNr','varchar(50)','1','0','1'],
    ['TA06_Mat01','varchar(50)','1','0','1'],
    ['TA06_Mat02','varchar(50)','1','0','1'],
    ['TA06_MatBuch','varchar(10)','1','0','1'],
    ['TA06_NC_Prog','varchar(100)','1','0','1'],
    ['TA06_NC_Status','varchar(10)','1','0','1'],
    ['TA06_TVLT','varchar(30)','1','0','1'],
    ['TA06_TVLTGrp','varchar(30)','1','0','1'],
    ['TA06_LohnGrp','varchar(30)','1','0','1'],
    ['TA06_PrKn1','integer','1','0','1'],
    ['TA06_PrKn2','integer','1','0','1'],
    ['TA06_LagerPlatz','varchar(30)','1','0','1'],
    ['TA06_WagenNr','varchar(30)','1','0','1'],
    ['TA06_Istzeit','numeric(18,4)','1','0','1'],
    ['TA06_StartTerm_Ist','timestamp','1','0','1'],
    ['TA06_EndTerm_Ist','timestamp','1','0','1'],
    ['TA06_StartPersNr','integer','1','0','1'],
    ['TA06_EndPersNr','integer','1','0','1'],
    ['TA06_Freigabe','integer','1','1','0'],
    ['TA06_Inaktiv','integer','1','1','0'],
    ['TA06_Gen_Stat','varchar(4)','1','1','0'],
    ['TA06_Auf_Stat','varchar(4)','1','1','0'],
    ['TA06_Sys_Stat','varchar(4)','1','1','0'],
    ['TA06_Status','integer','1','1','0'],
    ['TA06_Herkunft','varchar(32)','1','1','0'],
    ['TA06_Anlage','timestamp','1','1','1'],
    ['TA06_Aenderung','timestamp','1','1','1'],
    ['TA06_User','varchar(20)','1','1','1']];
  t text;
  d text;
BEGIN
  FOREACH c SLICE 1 IN ARRAY cols LOOP
    d := CASE WHEN c[2] LIKE 'varchar%' THEN ' DEFAULT ''''' WHEN c[2] = 'timestamp' THEN '' ELSE ' DEFAULT 0' END;
    FOR i IN 1..3 LOOP
      IF c[2 + i] = '1' THEN
        EXECUTE format('ALTER TABLE TA06_FAD%s ADD COLUMN IF NOT EXISTS %s %s%s', i, c[1], c[2], d);
      END IF;
    END LOOP;
  END LOOP;
END $$;

-- Surcharges of a step, one row per document number and type.
CREATE TABLE IF NOT EXISTS TA07_FAD1Zus (
  TA07_FirmaNr varchar(10) NOT NULL,
  TA07_BelegNr varchar(30) NOT NULL,
  TA07_Typ varchar(10) NOT NULL,
  PRIMARY KEY (TA07_FirmaNr, TA07_BelegNr, TA07_Typ)
);
ALTER TABLE TA07_FAD1Zus ADD COLUMN IF NOT EXISTS TA07_PersNr integer DEFAULT 0;
ALTER TABLE TA07_FAD1Zus ADD COLUMN IF NOT EXISTS TA07_ZusArt varchar(10) DEFAULT '';
ALTER TABLE TA07_FAD1Zus ADD COLUMN IF NOT EXISTS TA07_Zuschlag numeric(18,4) DEFAULT 0;
ALTER TABLE TA07_FAD1Zus ADD COLUMN IF NOT EXISTS TA07_TR numeric(18,4) DEFAULT 0;
ALTER TABLE TA07_FAD1Zus ADD COLUMN IF NOT EXISTS TA07_TR1 numeric(18,4) DEFAULT 0;
ALTER TABLE TA07_FAD1Zus ADD COLUMN IF NOT EXISTS TA07_TRKn integer DEFAULT 0;
ALTER TABLE TA07_FAD1Zus ADD COLUMN IF NOT EXISTS TA07_AnlPersNr integer DEFAULT 0;
ALTER TABLE TA07_FAD1Zus ADD COLUMN IF NOT EXISTS TA07_AnlDatum timestamp;
ALTER TABLE TA07_FAD1Zus ADD COLUMN IF NOT EXISTS TA07_Herkunft varchar(32) DEFAULT '';
ALTER TABLE TA07_FAD1Zus ADD COLUMN IF NOT EXISTS TA07_Anlage timestamp;
ALTER TABLE TA07_FAD1Zus ADD COLUMN IF NOT EXISTS TA07_Aenderung timestamp;
ALTER TABLE TA07_FAD1Zus ADD COLUMN IF NOT EXISTS TA07_User varchar(20) DEFAULT '';

-- Variables of an order (the field set of TA08_GetClv); the code names no table for it.
CREATE TABLE IF NOT EXISTS TA08_FAVar (
  TA08_FirmaNr varchar(10) NOT NULL,
  TA08_FA_Nr varchar(30) NOT NULL,
  TA08_Var varchar(30) NOT NULL,
  PRIMARY KEY (TA08_FirmaNr, TA08_FA_Nr, TA08_Var)
);
ALTER TABLE TA08_FAVar ADD COLUMN IF NOT EXISTS TA08_VarBez varchar(100) DEFAULT '';
ALTER TABLE TA08_FAVar ADD COLUMN IF NOT EXISTS TA08_Value varchar(255) DEFAULT '';
ALTER TABLE TA08_FAVar ADD COLUMN IF NOT EXISTS TA08_ValueNum numeric(18,4) DEFAULT 0;
ALTER TABLE TA08_FAVar ADD COLUMN IF NOT EXISTS TA08_ValueBez varchar(100) DEFAULT '';
ALTER TABLE TA08_FAVar ADD COLUMN IF NOT EXISTS TA08_Anlage timestamp;
ALTER TABLE TA08_FAVar ADD COLUMN IF NOT EXISTS TA08_Aenderung timestamp;
ALTER TABLE TA08_FAVar ADD COLUMN IF NOT EXISTS TA08_User varchar(20) DEFAULT '';

-- Articles.
ALTER TABLE TA20_Artikel ADD COLUMN IF NOT EXISTS TA20_Bez varchar(100) DEFAULT '';
ALTER TABLE TA20_Artikel ADD COLUMN IF NOT EXISTS TA20_ArtGr varchar(30) DEFAULT '';
ALTER TABLE TA20_Artikel ADD COLUMN IF NOT EXISTS TA20_ZeichNr varchar(50) DEFAULT '';
ALTER TABLE TA20_Artikel ADD COLUMN IF NOT EXISTS TA20_ArtGr2 varchar(30) DEFAULT '';
ALTER TABLE TA20_Artikel ADD COLUMN IF NOT EXISTS TA20_RueckArt varchar(10) DEFAULT '';
ALTER TABLE TA20_Artikel ADD COLUMN IF NOT EXISTS TA20_Preis numeric(18,4) DEFAULT 0;
ALTER TABLE TA20_Artikel ADD COLUMN IF NOT EXISTS TA20_User varchar(20) DEFAULT '';

-- The steps of a document number, of an order key, and of a workplace for an order-number pattern
-- (open steps first).
CREATE OR REPLACE FUNCTION kstf_TA06Belegnr(p_firmanr varchar, p_belegnr varchar) RETURNS SETOF TA06_FAD1
LANGUAGE sql STABLE AS $$
  SELECT * FROM TA06_FAD1 WHERE TA06_FirmaNr = p_firmanr AND TA06_BelegNr = p_belegnr
  ORDER BY TA06_FA_Nr, TA06_FA_AgNr, TA06_FA_Sort
$$;

CREATE OR REPLACE FUNCTION kstf_TA06FANr(p_firmanr varchar, p_fanr varchar, p_agnr varchar, p_sort varchar) RETURNS SETOF TA06_FAD1
LANGUAGE sql STABLE AS $$
  SELECT * FROM TA06_FAD1 WHERE TA06_FirmaNr = p_firmanr AND TA06_FA_Nr = p_fanr
    AND TA06_FA_AgNr = p_agnr AND TA06_FA_Sort = p_sort
$$;

CREATE OR REPLACE FUNCTION kstf_TA06T905(p_firmanr varchar, p_platz varchar, p_fanr varchar) RETURNS SETOF TA06_FAD1
LANGUAGE sql STABLE AS $$
  SELECT * FROM TA06_FAD1 WHERE TA06_FirmaNr = p_firmanr AND TA06_Platz_Soll = p_platz
    AND TA06_FA_Nr LIKE p_fanr
  ORDER BY CASE WHEN TA06_Auf_Stat < '3' THEN 0 ELSE 1 END, TA06_FA_Nr, TA06_FA_AgNr, TA06_FA_Sort
$$;

-- Status of a document number from a booking (as TA06SetStatusBelegNr does it on FAD1), kept in
-- FAD2 (status) and FAD3 (persons and times) too.
CREATE OR REPLACE FUNCTION kspr_TA06SetStatusBelegNr(p_firmanr varchar, p_ts timestamp, p_persnr bigint,
  p_belegnr varchar, p_status varchar, p_platzist varchar, p_terminal varchar, p_user varchar) RETURNS void
LANGUAGE plpgsql AS $$
DECLARE
  s varchar := CASE WHEN p_status IN ('10','1','11') THEN '1' WHEN p_status IN ('20','21','2','25') THEN '2'
                    WHEN p_status IN ('30','31','3') THEN '3' WHEN p_status = '0' THEN '0' END;
BEGIN
  IF s IS NULL THEN RETURN; END IF;
  IF p_status IN ('10','1') THEN
    UPDATE TA06_FAD1 SET TA06_StartTerm_Ist = p_ts, TA06_StartPersNr = p_persnr,
      TA06_Platz_Ist = CASE WHEN p_platzist <> '' THEN p_platzist ELSE TA06_Platz_Soll END
    WHERE TA06_FirmaNr = p_firmanr AND TA06_BelegNr = p_belegnr
      AND (TA06_Auf_Stat = '0' OR TA06_StartTerm_Ist IS NULL);
  ELSIF s = '3' THEN
    UPDATE TA06_FAD1 SET TA06_EndTerm_Ist = p_ts, TA06_EndPersNr = p_persnr
    WHERE TA06_FirmaNr = p_firmanr AND TA06_BelegNr = p_belegnr AND TA06_Auf_Stat < '3';
    UPDATE TA06_FAD1 SET TA06_StartTerm_Ist = p_ts, TA06_StartPersNr = p_persnr
    WHERE TA06_FirmaNr = p_firmanr AND TA06_BelegNr = p_belegnr AND TA06_StartTerm_Ist IS NULL;
  END IF;
  UPDATE TA06_FAD1 SET TA06_Status = 0, TA06_Auf_Stat = s,
    TA06_Ist_PersNr = CASE WHEN s = '2' THEN TA06_Ist_PersNr ELSE p_persnr END
  WHERE TA06_FirmaNr = p_firmanr AND TA06_BelegNr = p_belegnr
    AND (s <> '1' OR TA06_Auf_Stat <> '3');
  UPDATE TA06_FAD2 b SET TA06_Status = a.TA06_Status, TA06_Auf_Stat = a.TA06_Auf_Stat,
    TA06_Platz_Ist = a.TA06_Platz_Ist, TA06_Aenderung = localtimestamp(0), TA06_User = p_user
  FROM TA06_FAD1 a
  WHERE a.TA06_FirmaNr = b.TA06_FirmaNr AND a.TA06_BelegNr = b.TA06_BelegNr
    AND b.TA06_FirmaNr = p_firmanr AND b.TA06_BelegNr = p_belegnr;
  UPDATE TA06_FAD3 c SET TA06_StartTerm_Ist = a.TA06_StartTerm_Ist, TA06_StartPersNr = a.TA06_StartPersNr,
    TA06_EndTerm_Ist = a.TA06_EndTerm_Ist, TA06_EndPersNr = a.TA06_EndPersNr, TA06_Ist_PersNr = a.TA06_Ist_PersNr,
    TA06_Aenderung = localtimestamp(0), TA06_User = p_user
  FROM TA06_FAD1 a
  WHERE a.TA06_FirmaNr = c.TA06_FirmaNr AND a.TA06_BelegNr = c.TA06_BelegNr
    AND c.TA06_FirmaNr = p_firmanr AND c.TA06_BelegNr = p_belegnr;
END $$;

-- Actual good and scrap quantity of a document number; the actual quantity is their sum.
CREATE OR REPLACE FUNCTION kspr_TA06UpdateMenge(p_firmanr varchar, p_belegnr varchar, p_gut numeric, p_aus numeric) RETURNS void
LANGUAGE sql AS $$
  UPDATE TA06_FAD2 SET TA06_Ist_Me = p_gut + p_aus, TA06_Ist_Me_Gut = p_gut, TA06_Ist_Me_Aus = p_aus,
    TA06_Aenderung = localtimestamp(0)
  WHERE TA06_FirmaNr = p_firmanr AND TA06_BelegNr = p_belegnr;
  UPDATE TA06_FAD1 SET TA06_Ist_Me = p_gut + p_aus, TA06_Ist_Me_Gut = p_gut, TA06_Ist_Me_Aus = p_aus,
    TA06_Aenderung = localtimestamp(0)
  WHERE TA06_FirmaNr = p_firmanr AND TA06_BelegNr = p_belegnr;
$$;
