-- CONFIG.SDF: methods, scales, temperature corrections and the settings (lookup/value).
-- methods is read by column position (classmethods.loadfromdatabase): keep this column order.
CREATE TABLE methods (name nvarchar(32), scale nvarchar(32), tc nvarchar(32), settemp float, stab_mode int, stab_parameter int,
 limits_0_parameter int, limits_0_lower float, limits_0_upper float, limits_1_parameter int, limits_1_lower float, limits_1_upper float,
 limits_2_parameter int, limits_2_lower float, limits_2_upper float, stab_value float, stab_noof int, resol int,
 eqconst_0 float, eqconst_1 float, eqconst_2 float, eqconst_3 float, secmode int, secscale nvarchar(32), sectc nvarchar(32), secresol int,
 i int PRIMARY KEY, multi float, tubelength float, range int, eqconst_4 float, eqconst_5 float, wavelength int, scans int,
 comment nvarchar(255), resoltemp int);
INSERT INTO methods VALUES ('normal', 'angular (°a)', 'none', 20, 0, 0, 99, 0, 0, 99, 0, 0, 99, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0, 'angular (°a)', 'none', 2, 0, 1, 2, 3, 0, 0, 589, 1, '', 1);
INSERT INTO methods VALUES ('span', 'angular (°a)', 'none', 20, 0, 0, 99, 0, 0, 99, 0, 0, 99, 0, 0, 0.00001, 5, 1, 0, 0, 0, 0, 0, 'angular (°a)', 'none', 2, 1, 1, 2, 3, 0, 0, 589, 1, '', 1);

-- Settings: methods_* (classmethods) and <group>_<field> of classconfig.
CREATE TABLE config (lookup nvarchar(64) PRIMARY KEY, value nvarchar(255));
INSERT INTO config VALUES ('methods_usemethods', '0');
INSERT INTO config VALUES ('methods_selected', '0');
INSERT INTO config VALUES ('methods_hidenom', '0');
INSERT INTO config VALUES ('methods_selectmeth', '0');

-- Scales: equation 100 plain (consts(0) multiplier, consts(1) offset), 101 ISS, 102-107 derived
-- scales; consts(2) is the purity factor. dform: bits 0-2 integer digits, bit 3 no sign, bits 4-7 decimals.
CREATE TABLE scales (i int PRIMARY KEY, name nvarchar(32), id nvarchar(16), equation int, dform int,
 const_0 float, const_1 float, const_2 float, const_3 float, const_4 float, const_5 float);
INSERT INTO scales VALUES (0, 'angular (°a)', '°a', 100, 51, 1, 0, 0, 0, 0, 0);
INSERT INTO scales VALUES (1, 'iss (°z)', '°z', 101, 35, 1, 0, 0, 0, 0, 0);
INSERT INTO scales VALUES (2, 'specif. rotation', '[a]', 102, 36, 1, 0, 0, 0, 0, 0);
INSERT INTO scales VALUES (3, 'conc. (g/cm3)', 'g/cm3', 103, 52, 1, 0, 0, 0, 0, 0);
INSERT INTO scales VALUES (4, 'purity', '%p', 104, 35, 1, 0, 26000, 0, 0, 0);
INSERT INTO scales VALUES (5, '% inv sucrose', '%i', 105, 35, 1, 0, 0, 0, 0, 0);
INSERT INTO scales VALUES (6, '% change', '%c', 106, 35, 1, 0, 0, 0, 0, 0);
INSERT INTO scales VALUES (7, 'specif. rotation-m', '[m]', 107, 36, 1, 0, 0, 0, 0, 0);

-- Temperature corrections: consts(0) is the coefficient per °C, applied as 1 + c*(T-20).
CREATE TABLE tcs (i int PRIMARY KEY, name nvarchar(32), id nvarchar(16),
 const_0 float, const_1 float, const_2 float, const_3 float, const_4 float, const_5 float);
INSERT INTO tcs VALUES (0, 'none', 'n', 0, 0, 0, 0, 0, 0);
INSERT INTO tcs VALUES (1, 'sugar', 's', 0, 0, 0, 0, 0, 0);
INSERT INTO tcs VALUES (2, 'quartz', 'q', 0, 0, 0, 0, 0, 0);
