-- instrument.sdf: the instrument's identity and hardware options (classinstrument). ADP450 is a 589 nm model
-- with the Peltier; the serial number is the one the sensor stand-in reports. Keys not listed here are added by
-- classinstrument.load with its defaults; the servicehistory table is created by classMaintenance.load.
-- Laid with: sqlite3 instrument.sdf < instrument.sdf.sql
CREATE TABLE information (lookup nvarchar(100) PRIMARY KEY, value nvarchar(100));
INSERT INTO information (lookup, value) VALUES
  ('serialno', 'PA12345'),
  ('model', 'ADP450'),
  ('maxresol', '2'),
  ('cfrenabled', '1'),
  ('disabledkeypad', '0'),
  ('usepeltier', '1'),
  ('rfidmod', '0');
