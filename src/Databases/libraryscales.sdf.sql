-- libraryscales.sdf: the scale library that Setup > Reading > Scales > new > From Library lists by name
-- (MenuSetupReading.loadlibraryscales) and copies one row of into CONFIG.SDF (classscales.loadlibraryscale).
-- Each column is read alone by name, so every one must be there. Columns as in CONFIG.SDF's scales:
-- dform = decimal places x 16 + (5 - decimal places), e.g. 35 = 2 decimal places; equation 101 = a degree
-- scale A + B x degrees + ..., 102 = specific rotation and 103 = concentration, both from the method's tube
-- length and its concentration or specific rotation (optics.calcpol). A filled codeno marks a fixed scale.
-- Names and IDs differ from the built-in scales (angular (°a) 'a, iss (°z) 'z), which are always there.
-- Laid with: sqlite3 libraryscales.sdf < libraryscales.sdf.sql
CREATE TABLE scales (name nvarchar(50), dform tinyint, id nvarchar(10), const_A real, const_B real, const_C real, const_D real,
  const_E real, const_F real, equation real, offset real, codeno nvarchar(20), rangemin real, rangemax real, rangeminri real,
  rangemaxri real);
INSERT INTO scales VALUES
  ('specific rotation', 35, 'sr', 0, 0, 0, 0, 0, 0, 102, 0, 'library', 0, 100, 0, 0),
  ('concentration (%)', 35, '%', 0, 0, 0, 0, 0, 0, 103, 0, 'library', 0, 100, 0, 0),
  -- 100 °V (Ventzke) = 34.657° at 589 nm.
  ('ventzke (°v)', 35, '''v', 0, 2.88542, 0, 0, 0, 0, 101, 0, 'library', 0, 100, 0, 0);
