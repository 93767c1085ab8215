-- The station's database for the SQL Server stand-in (stubs/SqlServer): the tables, and each stored
-- procedure that clsDataBase calls as a PostgreSQL function of the same name, with its parameters named
-- as the code names them. The stand-in calls them as SELECT * FROM name(param => value, ...).
SET client_min_messages = warning;

CREATE TABLE tblStation (
    WMOCode text PRIMARY KEY,
    StationName text,
    GPSLatitude double precision,
    GPSLongitude double precision,
    DailyGenerateService boolean NOT NULL DEFAULT true
);
CREATE TABLE tblSensorType (SensorTypeID serial PRIMARY KEY, SensorName text NOT NULL UNIQUE);
-- One row a sensor of a station.
CREATE TABLE tbljoinSensorType_loggerModule (
    id serial PRIMARY KEY,
    WMOCode text NOT NULL REFERENCES tblStation,
    SensorTypeID int NOT NULL REFERENCES tblSensorType,
    SensorAliasName text NOT NULL
);
CREATE TABLE tblSampling (
    SensorID int NOT NULL REFERENCES tbljoinSensorType_loggerModule,
    SampleDateTime timestamp NOT NULL,
    Value double precision
);
CREATE TABLE tblDaily (
    WMOCode text NOT NULL, DateTimeMilady timestamp NOT NULL,
    AirTemperatureMax float8, AirTemperatureMin float8, AirTemperatureAvg float8,
    HumidityMin float8, HumidityMax float8, HumidityAvg float8,
    RainSum float8, Evaporation float8, SunShine float8, WSMax float8, WDMax float8,
    SurfaceTempMin float8, SurfaceTempMax float8,
    Humidity03 float8, Humidity09 float8, Humidity15 float8,
    Temperature03 float8, Temperature09 float8, Temperature15 float8,
    AirPressure03 float8, AirPressure09 float8, AirPressure15 float8,
    QFF03 float8, QFF09 float8, QFF15 float8, QFFAvg float8, ISComplete boolean, AirPressureAvg float8,
    WetTemp03 float8, WetTemp09 float8, WetTemp15 float8, DewPoint03 float8, DewPoint09 float8, DewPoint15 float8,
    SoilTemp5 float8, SoilTemp10 float8, SoilTemp20 float8, SoilTemp50 float8, SoilTemp100 float8, SoilTemp30 float8,
    WetTempAvg float8, DEWPOINTAvg float8, Radiation float8, WaperPressure float8, WDPrevailing float8, WSPrevailing float8
);
CREATE TABLE tblGroup (GroupID serial PRIMARY KEY, GroupName text NOT NULL, GroupWelcomeMessage text, GroupRights text);
CREATE TABLE tblUser (
    UserID serial PRIMARY KEY, UserName text NOT NULL, UserPassword text, UserEmail text, UserMobile text,
    UserTel text, UserIP text, Userport text, FK_GroupID int REFERENCES tblGroup
);

-- Opening the window
CREATE FUNCTION usp_GetFirstSampleDateTimebyWMOCode(WMOCode text) RETURNS timestamp LANGUAGE sql AS $$
    SELECT min(s.SampleDateTime) FROM tblSampling s JOIN tbljoinSensorType_loggerModule j ON j.id = s.SensorID
    WHERE j.WMOCode = $1 $$;

-- Generating the daily rows. The tblSampling procedures and their tblFRC twins read the same shape
-- through station_samples: a station's samples from one table in [since, until), with each sensor's
-- alias and type name. A date passed for a day stands for that calendar day.
CREATE FUNCTION usp_tblFRC_DropAndCreate() RETURNS void LANGUAGE sql AS $$
    DROP TABLE IF EXISTS tblFRC;
    CREATE TABLE tblFRC (
        SensorID int NOT NULL REFERENCES tbljoinSensorType_loggerModule,
        FRCDateTime timestamp NOT NULL,
        Value double precision
    ) $$;
SELECT usp_tblFRC_DropAndCreate();

CREATE FUNCTION station_samples(frc boolean, station text, since timestamp, until timestamp)
RETURNS TABLE (SensorAliasName text, SensorName text, SampleDateTime timestamp, Value float8) LANGUAGE plpgsql AS $$
BEGIN
    RETURN QUERY EXECUTE format(
        'SELECT j.SensorAliasName, t.SensorName, s.%1$s, s.Value FROM %2$s s
         JOIN tbljoinSensorType_loggerModule j ON j.id = s.SensorID JOIN tblSensorType t USING (SensorTypeID)
         WHERE j.WMOCode = $1 AND s.%1$s >= $2 AND s.%1$s < $3 ORDER BY s.%1$s',
        CASE WHEN frc THEN 'FRCDateTime' ELSE 'SampleDateTime' END, CASE WHEN frc THEN 'tblFRC' ELSE 'tblSampling' END)
    USING station, since, until;
END $$;

-- The day's samples of one sensor.
CREATE FUNCTION day_samples(frc boolean, station text, day timestamp, alias text)
RETURNS TABLE (SampleDateTime timestamp, Value float8) LANGUAGE sql AS $$
    SELECT SampleDateTime, Value FROM station_samples(frc, station, day::date, day::date + 1) WHERE SensorAliasName = alias $$;

CREATE FUNCTION usp_tblSampling_GetAggrigateParameters(SampleDateTime timestamp, WMOCode text)
RETURNS TABLE (SensorAliasName text, Min float8, Max float8, Avg float8) LANGUAGE sql AS $$
    SELECT SensorAliasName, min(Value), max(Value), avg(Value) FROM station_samples(false, $2, $1::date, $1::date + 1) GROUP BY 1 $$;
CREATE FUNCTION usp_tblFRC_GetAggrigateParameters(FRCDateTime timestamp, WMOCode text)
RETURNS TABLE (SensorAliasName text, Min float8, Max float8, Avg float8) LANGUAGE sql AS $$
    SELECT SensorAliasName, min(Value), max(Value), avg(Value) FROM station_samples(true, $2, $1::date, $1::date + 1) GROUP BY 1 $$;

CREATE FUNCTION usp_tblSampling_GetMinTemp(SampleDate timestamp, WMOCode text) RETURNS float8 LANGUAGE sql AS
    $$ SELECT min(Value) FROM day_samples(false, $2, $1, 'Air Temperature') $$;
CREATE FUNCTION usp_tblFRC_GetMinTemp(FRCDate timestamp, WMOCode text) RETURNS float8 LANGUAGE sql AS
    $$ SELECT min(Value) FROM day_samples(true, $2, $1, 'Air Temperature') $$;
CREATE FUNCTION usp_tblSampling_GetmaxTemp(SampleDate timestamp, WMOCode text) RETURNS float8 LANGUAGE sql AS
    $$ SELECT max(Value) FROM day_samples(false, $2, $1, 'Air Temperature') $$;
CREATE FUNCTION usp_tblFRC_GetmaxTemp(FRCDate timestamp, WMOCode text) RETURNS float8 LANGUAGE sql AS
    $$ SELECT max(Value) FROM day_samples(true, $2, $1, 'Air Temperature') $$;
CREATE FUNCTION usp_tblSampling_GetEvaporation(SampleDate timestamp, WMOCode text) RETURNS float8 LANGUAGE sql AS
    $$ SELECT sum(Value) FROM day_samples(false, $2, $1, 'Evaporation') $$;
CREATE FUNCTION usp_tblFRC_GetEvaporation(FRCDate timestamp, WMOCode text) RETURNS float8 LANGUAGE sql AS
    $$ SELECT sum(Value) FROM day_samples(true, $2, $1, 'Evaporation') $$;
CREATE FUNCTION usp_tblSampling_GetRainSum(SampleDate timestamp, WMOCode text) RETURNS float8 LANGUAGE sql AS
    $$ SELECT sum(Value) FROM day_samples(false, $2, $1, 'Rain') $$;
-- Sunshine minutes of the day up to that time.
CREATE FUNCTION usp_tblSampling_GetSunShine(SampleDateTime timestamp, WMOCode text) RETURNS float8 LANGUAGE sql AS
    $$ SELECT sum(Value) FROM day_samples(false, $2, $1, 'Sunshine') WHERE SampleDateTime <= $1 $$;
CREATE FUNCTION usp_tblFRC_GetSunShine(FRCDateTime timestamp, WMOCode text) RETURNS float8 LANGUAGE sql AS
    $$ SELECT sum(Value) FROM day_samples(true, $2, $1, 'Sunshine') WHERE SampleDateTime <= $1 $$;

-- No row when the station has no sensor of that alias.
CREATE FUNCTION usp_tbljoinSensorType_loggerModule_IsExistSensor(aliasname text, wmocode text) RETURNS SETOF int LANGUAGE sql AS
    $$ SELECT id FROM tbljoinSensorType_loggerModule WHERE SensorAliasName = $1 AND WMOCode = $2 LIMIT 1 $$;
CREATE FUNCTION usp_tblSamplings_Lambrecht_WaterLevel(sampleDate timestamp) RETURNS TABLE (Value float8) LANGUAGE sql AS $$
    SELECT s.Value FROM tblSampling s JOIN tbljoinSensorType_loggerModule j ON j.id = s.SensorID
    WHERE j.SensorAliasName = 'Water Level' AND s.SampleDateTime = $1 $$;

CREATE FUNCTION usp_tblSampling_GetRadiation(WMOCode text, StartDateTime timestamp, EndDateTime timestamp)
RETURNS TABLE (sensorName text, Value float8, SampleDateTime timestamp) LANGUAGE sql AS $$
    SELECT SensorName, Value, SampleDateTime FROM station_samples(false, $1, $2, $3)
    WHERE SensorName IN ('Radiation', 'TotalRadiation') $$;

-- The direction met most often, to the nearest ten degrees, and the mean speed sampled with it.
CREATE FUNCTION wind_prevailing(frc boolean, station text, day timestamp)
RETURNS TABLE (windSpeed float8, windDirection float8) LANGUAGE sql AS $$
    WITH direction AS (SELECT SampleDateTime, round(Value / 10) * 10 AS dir FROM day_samples(frc, station, day, 'Wind Direction')),
    prevailing AS (SELECT dir FROM direction GROUP BY dir ORDER BY count(*) DESC, dir LIMIT 1)
    SELECT (SELECT avg(s.Value) FROM day_samples(frc, station, day, 'Wind Speed') s JOIN direction d USING (SampleDateTime)
            WHERE d.dir = p.dir), p.dir
    FROM (SELECT 1) one LEFT JOIN prevailing p ON true $$;
CREATE FUNCTION usp_tblSampling_WindPreviling(WMOCode text, SampleDateTime timestamp)
RETURNS TABLE (windSpeed float8, windDirection float8) LANGUAGE sql AS 'SELECT * FROM wind_prevailing(false, $1, $2)';
CREATE FUNCTION usp_tblFRC_WindPreviling(WMOCode text, FRCDateTime timestamp)
RETURNS TABLE (windSpeed float8, windDirection float8) LANGUAGE sql AS 'SELECT * FROM wind_prevailing(true, $1, $2)';

-- The day's highest speed, and the direction sampled at that time; a row only for what the day holds.
CREATE FUNCTION wind_speed_max(frc boolean, station text, day timestamp)
RETURNS TABLE (SensorAliasName text, Value float8) LANGUAGE sql AS $$
    WITH top AS (SELECT SampleDateTime, Value FROM day_samples(frc, station, day, 'Wind Speed')
                 ORDER BY Value DESC NULLS LAST, SampleDateTime LIMIT 1)
    SELECT 'Wind Speed', Value FROM top
    UNION ALL
    SELECT 'Wind Direction', d.Value FROM day_samples(frc, station, day, 'Wind Direction') d JOIN top USING (SampleDateTime) $$;
CREATE FUNCTION usp_tblSampling_WindSpeedMax(WMOCode text, DateTime timestamp)
RETURNS TABLE (SensorAliasName text, Value float8) LANGUAGE sql AS 'SELECT * FROM wind_speed_max(false, $1, $2)';
CREATE FUNCTION usp_tblFRC_WindSpeedMax(WMOCode text, DateTime timestamp)
RETURNS TABLE (SensorAliasName text, Value float8) LANGUAGE sql AS 'SELECT * FROM wind_speed_max(true, $1, $2)';

-- Every sensor's sample taken at Hours:00 of the day.
CREATE FUNCTION usp_tblSampling_GetSensorValueByDateforSpecialHours(SampleDateTime timestamp, WMOCode text, Hours int)
RETURNS TABLE (sampleDateTime timestamp, SensorAliasName text, Value float8) LANGUAGE sql AS $$
    SELECT SampleDateTime, SensorAliasName, Value FROM station_samples(false, $2, $1::date + $3 * interval '1 hour', $1::date + $3 * interval '1 hour' + interval '1 second') $$;
CREATE FUNCTION usp_tblfrcs_GetSensorValueByDateforSpecialHours(FRCDateTime timestamp, WMOCode text, Hours int)
RETURNS TABLE (sampleDateTime timestamp, SensorAliasName text, Value float8) LANGUAGE sql AS $$
    SELECT SampleDateTime, SensorAliasName, Value FROM station_samples(true, $2, $1::date + $3 * interval '1 hour', $1::date + $3 * interval '1 hour' + interval '1 second') $$;

-- Writing the day
CREATE FUNCTION usp_tblDaily_IsDayExist(strDate timestamp, WMOCode text) RETURNS bigint LANGUAGE sql AS
    $$ SELECT count(*) FROM tblDaily WHERE WMOCode = $2 AND DateTimeMilady::date = $1::date $$;
CREATE FUNCTION usp_tblDaily_Insert(WMOCode text, DateTimeMilady timestamp,
    AirTemperatureMax float8, AirTemperatureMin float8, AirTemperatureAvg float8,
    HumidityMin float8, HumidityMax float8, HumidityAvg float8,
    RainSum float8, Evaporation float8, SunShine float8, WSMax float8, WDMax float8,
    SurfaceTempMin float8, SurfaceTempMax float8,
    Humidity03 float8, Humidity09 float8, Humidity15 float8,
    Temperature03 float8, Temperature09 float8, Temperature15 float8,
    AirPressure03 float8, AirPressure09 float8, AirPressure15 float8,
    QFF03 float8, QFF09 float8, QFF15 float8, QFFAvg float8, ISComplete boolean, AirPressureAvg float8,
    WetTemp03 float8, WetTemp09 float8, WetTemp15 float8, DewPoint03 float8, DewPoint09 float8, DewPoint15 float8,
    SoilTemp5 float8, SoilTemp10 float8, SoilTemp20 float8, SoilTemp50 float8, SoilTemp100 float8, SoilTemp30 float8,
    WetTempAvg float8, DEWPOINTAvg float8, Radiation float8, WaperPressure float8, WDPrevailing float8, WSPrevailing float8)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO tblDaily VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19, $20,
        $21, $22, $23, $24, $25, $26, $27, $28, $29, $30, $31, $32, $33, $34, $35, $36, $37, $38, $39, $40, $41, $42, $43,
        $44, $45, $46, $47, $48) $$;
-- All but rain, evaporation, sunshine and the surface temperatures, which have their own updates.
CREATE FUNCTION usp_tblDaily_UpdateTable(WMOCode text, DateTimeMilady timestamp,
    AirTemperatureMax float8, AirTemperatureMin float8, AirTemperatureAvg float8,
    HumidityMin float8, HumidityMax float8, HumidityAvg float8, WSMax float8, WDMax float8,
    Humidity03 float8, Humidity09 float8, Humidity15 float8,
    Temperature03 float8, Temperature09 float8, Temperature15 float8,
    AirPressure03 float8, AirPressure09 float8, AirPressure15 float8,
    QFF03 float8, QFF09 float8, QFF15 float8, QFFAvg float8, ISComplete boolean, AirPressureAvg float8,
    WetTemp03 float8, WetTemp09 float8, WetTemp15 float8, DewPoint03 float8, DewPoint09 float8, DewPoint15 float8,
    SoilTemp5 float8, SoilTemp10 float8, SoilTemp20 float8, SoilTemp50 float8, SoilTemp100 float8, SoilTemp30 float8,
    WetTempAvg float8, DEWPOINTAvg float8, Radiation float8, WaperPressure float8, WDPrevailing float8, WSPrevailing float8)
RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
    UPDATE tblDaily d SET DateTimeMilady = DateTimeMilady,
        AirTemperatureMax = AirTemperatureMax, AirTemperatureMin = AirTemperatureMin, AirTemperatureAvg = AirTemperatureAvg,
        HumidityMin = HumidityMin, HumidityMax = HumidityMax, HumidityAvg = HumidityAvg, WSMax = WSMax, WDMax = WDMax,
        Humidity03 = Humidity03, Humidity09 = Humidity09, Humidity15 = Humidity15,
        Temperature03 = Temperature03, Temperature09 = Temperature09, Temperature15 = Temperature15,
        AirPressure03 = AirPressure03, AirPressure09 = AirPressure09, AirPressure15 = AirPressure15,
        QFF03 = QFF03, QFF09 = QFF09, QFF15 = QFF15, QFFAvg = QFFAvg, ISComplete = ISComplete, AirPressureAvg = AirPressureAvg,
        WetTemp03 = WetTemp03, WetTemp09 = WetTemp09, WetTemp15 = WetTemp15,
        DewPoint03 = DewPoint03, DewPoint09 = DewPoint09, DewPoint15 = DewPoint15,
        SoilTemp5 = SoilTemp5, SoilTemp10 = SoilTemp10, SoilTemp20 = SoilTemp20, SoilTemp50 = SoilTemp50,
        SoilTemp100 = SoilTemp100, SoilTemp30 = SoilTemp30, WetTempAvg = WetTempAvg, DEWPOINTAvg = DEWPOINTAvg,
        Radiation = Radiation, WaperPressure = WaperPressure, WDPrevailing = WDPrevailing, WSPrevailing = WSPrevailing
    WHERE d.WMOCode = WMOCode AND d.DateTimeMilady::date = DateTimeMilady::date;
END $$;
CREATE FUNCTION usp_tblDaily_UpdateTable_SurfaceTemp(WMOCode text, DateTimeMilady timestamp, SurfaceTempMin float8, SurfaceTempMax float8)
RETURNS void LANGUAGE sql AS $$
    UPDATE tblDaily SET SurfaceTempMin = $3, SurfaceTempMax = $4 WHERE WMOCode = $1 AND DateTimeMilady::date = $2::date $$;
CREATE FUNCTION usp_tblDaily_UpdateTable_Rain(WMOCode text, DateTimeMilady timestamp, RainSum float8) RETURNS void LANGUAGE sql AS
    $$ UPDATE tblDaily SET RainSum = $3 WHERE WMOCode = $1 AND DateTimeMilady::date = $2::date $$;
CREATE FUNCTION usp_tblDaily_UpdateTable_Evaporation(WMOCode text, DateTimeMilady timestamp, Evaporation float8) RETURNS void LANGUAGE sql AS
    $$ UPDATE tblDaily SET Evaporation = $3 WHERE WMOCode = $1 AND DateTimeMilady::date = $2::date $$;
CREATE FUNCTION usp_tblDaily_UpdateTable_SunShine(WMOCode text, DateTimeMilady timestamp, SunShine float8) RETURNS void LANGUAGE sql AS
    $$ UPDATE tblDaily SET SunShine = $3 WHERE WMOCode = $1 AND DateTimeMilady::date = $2::date $$;

-- The steps around it
CREATE FUNCTION usp_tblDaily_Delete() RETURNS void LANGUAGE sql AS 'DELETE FROM tblDaily';
-- SQL Server's shrink: VACUUM FULL, which can't run inside a function, so it runs on its own connection.
CREATE EXTENSION dblink;
CREATE FUNCTION Sherink_DB() RETURNS void LANGUAGE sql AS $$
    SELECT dblink_exec(format('host=127.0.0.1 port=%s dbname=%s user=%s', current_setting('port'), current_database(), current_user),
        'VACUUM FULL') $$;

-- Users and groups
CREATE FUNCTION LoginCheck(UserName text, Password text) RETURNS SETOF text LANGUAGE sql AS
    $$ SELECT UserName FROM tblUser WHERE UserName = $1 AND UserPassword = $2 LIMIT 1 $$;
CREATE FUNCTION usp_ISUserExist(GroupID int, UserName text) RETURNS SETOF tblUser LANGUAGE sql AS
    $$ SELECT * FROM tblUser WHERE FK_GroupID = $1 AND UserName = $2 $$;
CREATE FUNCTION Usp_tblUser_Insert(UserName text, UserPassword text, UserEmail text, UserMobile text, UserTel text,
    UserIP text, Userport text, GroupID int) RETURNS int LANGUAGE sql AS $$
    INSERT INTO tblUser (UserName, UserPassword, UserEmail, UserMobile, UserTel, UserIP, Userport, FK_GroupID)
    VALUES ($1, $2, $3, $4, $5, $6, $7, $8) RETURNING UserID $$;
CREATE FUNCTION usp_tbluser_Update(UserName text, UserPassword text, UserEmail text, UserMobile text, UserTel text,
    UserIP text, Userport text, UserID int) RETURNS void LANGUAGE sql AS $$
    UPDATE tblUser SET UserName = $1, UserPassword = $2, UserEmail = $3, UserMobile = $4, UserTel = $5, UserIP = $6,
        Userport = $7 WHERE UserID = $8 $$;
CREATE FUNCTION usp_IsGroupExist(GroupName text) RETURNS SETOF tblGroup LANGUAGE sql AS
    $$ SELECT * FROM tblGroup WHERE GroupName = $1 $$;
CREATE FUNCTION usp_tblGroupInsert(GroupName text, GroupWelcomeMessage text, GroupRights text) RETURNS int LANGUAGE sql AS
    $$ INSERT INTO tblGroup (GroupName, GroupWelcomeMessage, GroupRights) VALUES ($1, $2, $3) RETURNING GroupID $$;
CREATE FUNCTION usp_tblGroup_Update(GroupName text, GroupWelcomeMessage text, GroupRights text, GroupID int) RETURNS void LANGUAGE sql AS
    $$ UPDATE tblGroup SET GroupName = $1, GroupWelcomeMessage = $2, GroupRights = $3 WHERE GroupID = $4 $$;
CREATE FUNCTION usp_GetInfoGroupByGroupID(GroupID int) RETURNS SETOF tblGroup LANGUAGE sql AS
    $$ SELECT * FROM tblGroup WHERE GroupID = $1 $$;
CREATE FUNCTION usp_GetInfoUserByGroupID(FK_GroupID int) RETURNS SETOF tblUser LANGUAGE sql AS
    $$ SELECT * FROM tblUser WHERE FK_GroupID = $1 ORDER BY UserID $$;
CREATE FUNCTION usp_GetInfoUserByGroupIDAndUserName(FK_GroupID int, UserName text) RETURNS SETOF tblUser LANGUAGE sql AS
    $$ SELECT * FROM tblUser WHERE FK_GroupID = $1 AND UserName = $2 $$;
CREATE VIEW UserAndGroup AS
    SELECT u.*, g.GroupName, g.GroupWelcomeMessage, g.GroupRights FROM tblUser u JOIN tblGroup g ON g.GroupID = u.FK_GroupID;
CREATE FUNCTION usp_GetUserAndGroup() RETURNS SETOF UserAndGroup LANGUAGE sql AS 'SELECT * FROM UserAndGroup ORDER BY UserID';

-- Stations
CREATE FUNCTION usp_GetStationWMOCodeForDailyGenerateService() RETURNS TABLE (WMOCode text) LANGUAGE sql AS
    $$ SELECT WMOCode FROM tblStation WHERE DailyGenerateService ORDER BY WMOCode $$;
CREATE FUNCTION usp_GetStationInfo_Load() RETURNS SETOF tblStation LANGUAGE sql AS 'SELECT * FROM tblStation ORDER BY WMOCode';

-- First and last dates
CREATE FUNCTION usp_tblDaily_GetlastDateThatIsComplete(WMOCode text) RETURNS timestamp LANGUAGE sql AS
    $$ SELECT max(DateTimeMilady) FROM tblDaily WHERE WMOCode = $1 AND ISComplete $$;
CREATE FUNCTION usp_tblSampling_GetFirstTime(WMOCode text) RETURNS timestamp LANGUAGE sql AS
    $$ SELECT min(SampleDateTime) FROM station_samples(false, $1, '-infinity', 'infinity') $$;
CREATE FUNCTION usp_tblFRC_GetFirstTime(WMOCode text) RETURNS timestamp LANGUAGE sql AS
    $$ SELECT min(SampleDateTime) FROM station_samples(true, $1, '-infinity', 'infinity') $$;

-- SUNSHINE1's readings: the Radiation and Diffused samples in the window, paired by sample time.
CREATE FUNCTION usp_tblSampling_Radiation_Diffuse(WMOCode text, StartDateTime timestamp, EndDateTime timestamp)
RETURNS TABLE (SampleDateTime timestamp, Radiation float8, Diffused float8) LANGUAGE sql AS $$
    SELECT SampleDateTime, r.Value, d.Value
    FROM (SELECT * FROM station_samples(false, $1, $2, $3) WHERE SensorName = 'Radiation') r
    FULL JOIN (SELECT * FROM station_samples(false, $1, $2, $3) WHERE SensorName = 'Diffused') d USING (SampleDateTime)
    ORDER BY SampleDateTime $$;
