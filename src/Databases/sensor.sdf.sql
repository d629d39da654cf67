-- sensor.sdf: calibration items (type 0 current, 1 last, 2 factory) and the sensor's settings (optics.calib, tec.tempconsts).
-- The span values are those the sensor stand-in reports, so the power-up calibration check finds them equal.
-- Laid with: sqlite3 sensor.sdf < sensor.sdf.sql
CREATE TABLE items (type int, vledsp float, spanaim float, spanconst float, lastzerodate nvarchar(30), lastzeroby nvarchar(100),
  lastzerodetails nvarchar(100), lastzeroaim float, lastspandate nvarchar(30), lastspanby nvarchar(100), lastspandetails nvarchar(130),
  lastspanaim float);
INSERT INTO items VALUES
  (0, 2.5, 33.6, 1, '', '', '', 0, '--/--/-- --:--', 'factory', '-', 33.6),
  (2, 2.5, 33.6, 1, '', '', '', 0, '--/--/-- --:--', 'factory', '-', 33.6);

CREATE TABLE config (lookup nvarchar(100) PRIMARY KEY, value nvarchar(100));
INSERT INTO config (lookup, value) VALUES
  ('calib_wavconst', '0'),
  ('temp_scalefactor_0', '20000'),
  ('temp_scalefactor_1', '20000'),
  ('temp_scalefactor_2', '20000'),
  ('temp_scalefactor_3', '20000');
