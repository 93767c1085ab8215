-- Stand-in for the station's logger services, which fill tblSampling: two days of ten-minute samples of
-- station 40754 (2026-12-01 and 2026-12-02), one sensor for each figure that the daily generation reads.
INSERT INTO tblStation VALUES ('40754', 'Sample station', 35.69, 51.31);
INSERT INTO tblSensorType (SensorName) VALUES
    ('Air Temperature'), ('Humidity'), ('Surface Temperature'), ('QFF'), ('Air Pressure'),
    ('Soil Temperature 5cm'), ('Soil Temperature 10cm'), ('Soil Temperature 20cm'), ('Soil Temperature 30cm'),
    ('Soil Temperature 50cm'), ('Soil Temperature 100cm'), ('Wet Temperature'), ('Dew Point'), ('Vapor Pressure'),
    ('Wind Speed'), ('Wind Direction'), ('Rain'), ('Sunshine'), ('Evaporation'), ('Radiation');
INSERT INTO tbljoinSensorType_loggerModule (WMOCode, SensorTypeID, SensorAliasName)
    SELECT '40754', SensorTypeID, SensorName FROM tblSensorType;
-- p follows the day: sin(p) is 1 at 15:00 and -1 at 03:00.
INSERT INTO tblSampling
SELECT j.id, t, round(CASE j.SensorAliasName
        WHEN 'Air Temperature' THEN 8 + 6 * sin(p)
        WHEN 'Humidity' THEN 60 - 20 * sin(p)
        WHEN 'Surface Temperature' THEN 6 + 9 * sin(p)
        WHEN 'QFF' THEN 1018 + 2 * cos(p)
        WHEN 'Air Pressure' THEN 880 + 2 * cos(p)
        WHEN 'Wet Temperature' THEN 5 + 4 * sin(p)
        WHEN 'Dew Point' THEN 1 + 2 * sin(p)
        WHEN 'Vapor Pressure' THEN 6.5 + sin(p)
        WHEN 'Wind Speed' THEN 3 + 2 * abs(sin(3 * p))
        WHEN 'Wind Direction' THEN 270 + 40 * sin(2 * p)
        WHEN 'Rain' THEN CASE WHEN extract(hour FROM t) BETWEEN 2 AND 4 THEN 0.2 ELSE 0 END
        WHEN 'Sunshine' THEN CASE WHEN extract(hour FROM t) BETWEEN 8 AND 15 THEN 10 ELSE 0 END
        WHEN 'Evaporation' THEN CASE WHEN extract(hour FROM t) BETWEEN 8 AND 15 THEN 0.05 ELSE 0 END
        WHEN 'Radiation' THEN greatest(0, 700 * sin((extract(epoch FROM t) / 3600 - 6) * pi() / 12))
        ELSE 9 + replace(replace(j.SensorAliasName, 'Soil Temperature ', ''), 'cm', '')::int / 20.0 + sin(p)
    END::numeric, 2)
FROM tbljoinSensorType_loggerModule j,
    generate_series(timestamp '2026-12-01 00:00', '2026-12-02 23:50', interval '10 minutes') t,
    LATERAL (SELECT (extract(epoch FROM t) / 3600 - 9) * pi() / 12 AS p) phase;
