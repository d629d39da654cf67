-- CONFIG.SDF: settings (config), methods, scales, temperature compensations (tcs), users and user types.
-- Rows are the program's own factory defaults (classmethods/classscales/classtcs/classusers.initialise)
-- for an ADP model at 589 nm, its Peltier controlling the temperature (temp_mode 1). Laid with: sqlite3 CONFIG.SDF < CONFIG.SDF.sql
CREATE TABLE config (lookup nvarchar(100) PRIMARY KEY, value nvarchar(255));
INSERT INTO config (lookup, value) VALUES
  ('methods_usemethods', '0'),
  ('methods_selected', '0'),
  ('methods_hidenom', '0'),
  ('methods_selectmeth', '0'),
  ('temp_mode', '1'),
  ('users_protectionlevel', '1'),
  ('users_selectiontype', '0'),
  ('users_pinlength', '3'),
  ('users_maxage', '0'),
  ('users_rememberlastuser', '0'),
  ('users_prohibitrecycling', '0'),
  ('users_userlockout', '0'),
  ('users_fastchange', '0'),
  ('users_pinresetonly', '0'),
  ('users_keeploggedin', '30'),
  ('users_netauthserverdomain', 'LDAP://global'),
  ('users_netauthserverip', '127.0.0.1'),
  ('users_netauthsharedpass', 'password');

CREATE TABLE methods (name nvarchar(50), active tinyint, scale nvarchar(50), tc nvarchar(50), settemp real, resol tinyint,
  stab_mode tinyint, stab_parameter tinyint, stab_value real, stab_noof tinyint, limits nvarchar(100), eqconsts nvarchar(100),
  secmode tinyint, secscale nvarchar(50), sectc nvarchar(50), secresol tinyint, tubelength real, range int, multi real, i int);
INSERT INTO methods (name, active, scale, tc, settemp, resol, stab_mode, stab_parameter, stab_value, stab_noof, limits, eqconsts,
  secmode, secscale, sectc, secresol, tubelength, range, multi, i) VALUES
  ('normal', 1, 'angular (°a)', 'none', 20, 1, 0, 0, 0, 0, '0;99,0,0,99,0,0,99,0,0,', '0,0,0,0,0,0,', 0, 'angular (°a)', 'none', 2, 200, 3, 1, 0),
  ('span', 1, 'angular (°a)', 'quartz', 20, 1, 0, 1, 0, 0, '0;99,0,0,99,0,0,99,0,0,', '0,0,0,0,0,0,', 0, '', '', 0, 200, 3, 1, 1);

-- SELECT * readers take the columns by position: keep this order.
CREATE TABLE scales (name nvarchar(50), dform tinyint, id nvarchar(10), const_A real, const_B real, const_C real, const_D real,
  const_E real, const_F real, equation real, offset real, codeno nvarchar(20), rangemin real, rangemax real, rangeminri real,
  rangemaxri real, i int);
INSERT INTO scales VALUES
  ('angular (°a)', 35, '''a', 0, 1, 0, 0, 0, 0, 100, 0, '', 0, 100, 0, 0, 0),
  ('iss (°z)', 35, '''z', 0, 2.888, 0, 0, 0, 0, 101, 0, '', 0, 100, 0, 0, 1);

CREATE TABLE tcs (name nvarchar(50), id nvarchar(10), const_A real, const_B real, const_C real, const_D real, const_E real,
  const_F real, equation real, codeno nvarchar(20), i int);
INSERT INTO tcs VALUES
  ('none', 'nc', 0, 0, 0, 0, 0, 0, 0, '', 0),
  ('sugar', 'sc', 0, 0, 0, 0, 0, 0, 2, '', 1),
  ('quartz', 'qc', 0, 0, 0, 0, 0, 0, 0, '', 2);

-- Rows 0 (unknown user) and 1 (engineer) are replaced in memory; the program needs the five.
CREATE TABLE users (i int, name nvarchar(50), actualname nvarchar(50), usertype nvarchar(50), pin nvarchar(50), tagid nvarchar(20),
  active tinyint, prevpins nvarchar(400), dob nvarchar(30), lastpinchange nvarchar(30), failedlogins tinyint, lockedoutinfo nvarchar(50));
INSERT INTO users VALUES
  (0, 'unknown user', 'Unknown user', 'none', '', '', 1, '', '2024-01-01 00:00:00', '2024-01-01 00:00:00', 0, ''),
  (1, 'engineer', 'Engineer', 'engineer', '*4191', '', 1, '', '2024-01-01 00:00:00', '2024-01-01 00:00:00', 0, ''),
  (2, 'administrator', 'Administrator', 'administrator', '000', '', 1, '', '2024-01-01 00:00:00', '2024-01-01 00:00:00', 0, ''),
  (3, 'calibrator', 'Calibrator', 'calibrator', '355', '', 1, '', '2024-01-01 00:00:00', '2024-01-01 00:00:00', 0, ''),
  (4, 'operator', 'Operator', 'operator', '123', '', 1, '', '2024-01-01 00:00:00', '2024-01-01 00:00:00', 0, '');

-- Read as i, name, rights, approval; active comes last.
CREATE TABLE usertypes (i int, name nvarchar(50), rights tinyint, approval tinyint, active tinyint);
INSERT INTO usertypes VALUES
  (0, 'none', 0, 0, 1),
  (1, 'engineer', 255, 0, 1),
  (2, 'administrator', 255, 3, 1),
  (3, 'calibrator', 63, 2, 1),
  (4, 'operator', 11, 1, 1);
