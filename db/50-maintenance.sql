-- Maintenance: version records, the hours status, and the
-- bookings table the message counter counts (TimeRecordData.22.vb, TimeRecordData_Config.vb,
-- TimeRecordData.23.vb, ClassCollection.vb ISN_Pers).
SET client_min_messages TO warning;
SET search_path TO dbo, public;

CREATE TABLE IF NOT EXISTS SVER_Version (
  SVER_Name varchar(50) NOT NULL,
  PRIMARY KEY (SVER_Name)
);
ALTER TABLE SVER_Version ADD COLUMN IF NOT EXISTS SVER_Nr varchar(50);
ALTER TABLE SVER_Version ADD COLUMN IF NOT EXISTS SVER_Update timestamp;
ALTER TABLE SVER_Version ADD COLUMN IF NOT EXISTS SVER_Text text;

CREATE TABLE IF NOT EXISTS U952_Stunden (
  U952_FirmaNr varchar(10) NOT NULL,
  U952_Datum timestamp NOT NULL,
  U952_PersNr bigint NOT NULL,
  PRIMARY KEY (U952_FirmaNr, U952_Datum, U952_PersNr)
);
ALTER TABLE U952_Stunden ADD COLUMN IF NOT EXISTS U952_Status integer;
ALTER TABLE U952_Stunden ADD COLUMN IF NOT EXISTS U952_Aenderung timestamp;
ALTER TABLE U952_Stunden ADD COLUMN IF NOT EXISTS U952_User varchar(20);

CREATE TABLE IF NOT EXISTS T951_Buchungsdaten (
  T951_FirmaNr varchar(10) NOT NULL,
  T951_DatumTS timestamp NOT NULL,
  T951_PersNr bigint NOT NULL,
  PRIMARY KEY (T951_FirmaNr, T951_DatumTS, T951_PersNr)
);
ALTER TABLE T951_Buchungsdaten ADD COLUMN IF NOT EXISTS T951_TagId timestamp;
ALTER TABLE T951_Buchungsdaten ADD COLUMN IF NOT EXISTS T951_Satzart varchar(10);

