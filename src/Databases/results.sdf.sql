-- results.sdf: saved readings (optics.result). Empty; the widths are those updatedatabaseifrequired asks for.
-- Laid with: sqlite3 results.sdf < results.sdf.sql
CREATE TABLE results (i int, reading float, numformat int, temps nvarchar(100), miscs nvarchar(200), batch nvarchar(100),
  [user] nvarchar(24), time nvarchar(10), date nvarchar(20), secreading float, secnumformat int, serialno nvarchar(20),
  software nvarchar(50), lastzero nvarchar(100), lastspan nvarchar(100), servicestatus nvarchar(100), eqconsts nvarchar(200),
  od real, stabstat nvarchar(20), exported tinyint, model nvarchar(20), location nvarchar(24), datetime nvarchar(30),
  usertype nvarchar(24),
  method_name nvarchar(50), method_active tinyint, method_scale nvarchar(50), method_tc nvarchar(50), method_settemp real,
  method_resol tinyint, method_stab_mode tinyint, method_stab_parameter tinyint, method_stab_value real, method_stab_noof tinyint,
  method_limits nvarchar(100), method_eqconsts nvarchar(100), method_secmode tinyint, method_secscale nvarchar(50),
  method_sectc nvarchar(50), method_secresol tinyint, method_tubelength real, method_range int, method_multi real,
  submitter nvarchar(24), submittertype nvarchar(24), submitterresult tinyint, submittercomment nvarchar(255), submitterdate nvarchar(30),
  reviewer nvarchar(24), reviewertype nvarchar(24), reviewerresult tinyint, reviewercomment nvarchar(255), reviewerdate nvarchar(30),
  approver nvarchar(24), approvertype nvarchar(24), approverresult tinyint, approvercomment nvarchar(255), approverdate nvarchar(30),
  comment nvarchar(255));
