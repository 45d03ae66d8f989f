-- Maintenance: version records, the hours status, and the
-- bookings table the message counter counts (TimeRecordData.Maintenance.vb, TimeRecordData_Config.vb,
-- TimeRecordData.HelpTablesLeave.vb, ClassCollection.vb ISN_Pers).
SET client_min_messages TO warning;
SET search_path TO dbo, public;

ALTER TABLE SVER_Version ADD COLUMN IF NOT EXISTS SVER_Text text;

CREATE TABLE IF NOT EXISTS U952_Stunden (
  U952_FirmaNr varchar(10) NOT NULL,
  U952_Datum timestamp NOT NULL,
  U952_PersNr integer NOT NULL,
  PRIMARY KEY (U952_FirmaNr, U952_Datum, U952_PersNr)
);
ALTER TABLE U952_Stunden ADD COLUMN IF NOT EXISTS U952_Status integer;
ALTER TABLE U952_Stunden ADD COLUMN IF NOT EXISTS U952_Aenderung timestamp;
ALTER TABLE U952_Stunden ADD COLUMN IF NOT EXISTS U952_User varchar(20);


