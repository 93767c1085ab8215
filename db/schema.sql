-- The station's database for the SQL Server stand-in (stubs/SqlServer): the tables, and each stored
-- procedure that clsDataBase calls as a PostgreSQL function of the same name, with its parameters named
-- as the code names them. The stand-in calls them as SELECT * FROM name(param => value, ...).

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
