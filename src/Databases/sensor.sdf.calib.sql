-- sensor.sdf: zero and span calibration per wavelength (optics.classcalib). A wavelength without a
-- row is factory set: zero 0, span 1. Dates are dd/MM/yy HH:mm.
CREATE TABLE calibration (wavelength int PRIMARY KEY, zero_const float, zero_date nvarchar(20), zero_user nvarchar(64), zero_batch nvarchar(64), span_const float, span_date nvarchar(20), span_user nvarchar(64), span_batch nvarchar(64), span_details nvarchar(100));
