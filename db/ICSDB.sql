-- ICSDB for MariaDB: the tables and the stored procedures that clsDataBase calls.
-- Each procedure takes its caller's parameters (names without '@') and returns the columns its
-- caller reads. Loading this file again keeps the tables and their rows, and drops and re-creates
-- the view and the procedures.

CREATE TABLE IF NOT EXISTS tblGroup (
  GroupID INT AUTO_INCREMENT PRIMARY KEY,
  GroupName VARCHAR(100),
  GroupWelcomeMessage VARCHAR(500),
  GroupRights VARCHAR(500)
);

CREATE TABLE IF NOT EXISTS tblUser (
  UserID INT AUTO_INCREMENT PRIMARY KEY,
  UserName VARCHAR(100),
  UserPassword VARCHAR(100),
  UserEmail VARCHAR(100),
  UserMobile VARCHAR(50),
  UserTel VARCHAR(50),
  UserIP VARCHAR(50),
  Userport VARCHAR(10),
  FK_GroupID INT
);

CREATE TABLE IF NOT EXISTS tblStation (
  WMOCode VARCHAR(20) PRIMARY KEY,
  StationName VARCHAR(100),
  GPSLongitude DOUBLE,
  GPSLatitude DOUBLE
);

CREATE TABLE IF NOT EXISTS tbljoinSensorType_loggerModule (
  WMOCode VARCHAR(20),
  AliasName VARCHAR(100)
);

CREATE TABLE IF NOT EXISTS tblSampling (
  WMOCode VARCHAR(20),
  SensorAliasName VARCHAR(100),
  Value DOUBLE,
  SampleDateTime DATETIME,
  KEY (WMOCode, SampleDateTime)
);

CREATE TABLE IF NOT EXISTS tblFRC (
  WMOCode VARCHAR(20),
  SensorAliasName VARCHAR(100),
  Value DOUBLE,
  FRCDateTime DATETIME,
  KEY (WMOCode, FRCDateTime)
);

CREATE TABLE IF NOT EXISTS tblDaily (
  WMOCode VARCHAR(20),
  DateTimeMilady DATETIME,
  ISComplete BOOLEAN,
  AirTemperatureMax FLOAT, AirTemperatureMin FLOAT, AirTemperatureAvg FLOAT,
  HumidityMin FLOAT, HumidityMax FLOAT, HumidityAvg FLOAT,
  RainSum FLOAT, Evaporation FLOAT, SunShine FLOAT, WSMax FLOAT, WDMax FLOAT,
  SurfaceTempMin FLOAT, SurfaceTempMax FLOAT,
  Humidity03 FLOAT, Humidity09 FLOAT, Humidity15 FLOAT,
  Temperature03 FLOAT, Temperature09 FLOAT, Temperature15 FLOAT,
  AirPressure03 FLOAT, AirPressure09 FLOAT, AirPressure15 FLOAT,
  QFF03 FLOAT, QFF09 FLOAT, QFF15 FLOAT, QFFAvg FLOAT, AirPressureAvg FLOAT,
  WetTemp03 FLOAT, WetTemp09 FLOAT, WetTemp15 FLOAT,
  DewPoint03 FLOAT, DewPoint09 FLOAT, DewPoint15 FLOAT,
  SoilTemp5 FLOAT, SoilTemp10 FLOAT, SoilTemp20 FLOAT, SoilTemp50 FLOAT, SoilTemp100 FLOAT, SoilTemp30 FLOAT,
  WetTempAvg FLOAT, DEWPOINTAvg FLOAT, Radiation FLOAT, WaperPressure FLOAT,
  WDPrevailing FLOAT, WSPrevailing FLOAT,
  KEY (WMOCode, DateTimeMilady)
);

-- Both reading tables as one, so that the tblSampling (S) and tblFRC (F) forms of a procedure
-- share one body.
CREATE OR REPLACE VIEW vwReading AS
  SELECT 'S' AS Src, WMOCode, SensorAliasName, Value, SampleDateTime AS T FROM tblSampling
  UNION ALL
  SELECT 'F', WMOCode, SensorAliasName, Value, FRCDateTime FROM tblFRC;

DELIMITER //

-- Login, users and groups

DROP PROCEDURE IF EXISTS LoginCheck //
CREATE PROCEDURE LoginCheck(IN UserName VARCHAR(100), IN Password VARCHAR(100))
  SELECT u.UserName FROM tblUser u WHERE u.UserName = UserName AND u.UserPassword = Password //

DROP PROCEDURE IF EXISTS usp_ISUserExist //
CREATE PROCEDURE usp_ISUserExist(IN GroupID INT, IN UserName VARCHAR(100))
  SELECT u.UserID FROM tblUser u WHERE u.FK_GroupID = GroupID AND u.UserName = UserName //

DROP PROCEDURE IF EXISTS Usp_tblUser_Insert //
CREATE PROCEDURE Usp_tblUser_Insert(IN UserName VARCHAR(100), IN UserPassword VARCHAR(100),
  IN UserEmail VARCHAR(100), IN UserMobile VARCHAR(50), IN UserTel VARCHAR(50), IN UserIP VARCHAR(50),
  IN Userport VARCHAR(10), IN GroupID INT)
BEGIN
  INSERT INTO tblUser (UserName, UserPassword, UserEmail, UserMobile, UserTel, UserIP, Userport, FK_GroupID)
  VALUES (UserName, UserPassword, UserEmail, UserMobile, UserTel, UserIP, Userport, GroupID);
  SELECT LAST_INSERT_ID() AS UserID;
END //

DROP PROCEDURE IF EXISTS usp_tbluser_Update //
CREATE PROCEDURE usp_tbluser_Update(IN UserName VARCHAR(100), IN UserPassword VARCHAR(100),
  IN UserEmail VARCHAR(100), IN UserMobile VARCHAR(50), IN UserTel VARCHAR(50), IN UserIP VARCHAR(50),
  IN Userport VARCHAR(10), IN UserID INT)
  UPDATE tblUser u SET u.UserName = UserName, u.UserPassword = UserPassword, u.UserEmail = UserEmail,
    u.UserMobile = UserMobile, u.UserTel = UserTel, u.UserIP = UserIP, u.Userport = Userport
  WHERE u.UserID = UserID //

DROP PROCEDURE IF EXISTS usp_IsGroupExist //
CREATE PROCEDURE usp_IsGroupExist(IN GroupName VARCHAR(100))
  SELECT g.GroupID FROM tblGroup g WHERE g.GroupName = GroupName //

DROP PROCEDURE IF EXISTS usp_tblGroupInsert //
CREATE PROCEDURE usp_tblGroupInsert(IN GroupName VARCHAR(100), IN GroupWelcomeMessage VARCHAR(500),
  IN GroupRights VARCHAR(500))
BEGIN
  INSERT INTO tblGroup (GroupName, GroupWelcomeMessage, GroupRights) VALUES (GroupName, GroupWelcomeMessage, GroupRights);
  SELECT LAST_INSERT_ID() AS GroupID;
END //

DROP PROCEDURE IF EXISTS usp_tblGroup_Update //
CREATE PROCEDURE usp_tblGroup_Update(IN GroupName VARCHAR(100), IN GroupWelcomeMessage VARCHAR(500),
  IN GroupRights VARCHAR(500), IN GroupID INT)
  UPDATE tblGroup g SET g.GroupName = GroupName, g.GroupWelcomeMessage = GroupWelcomeMessage,
    g.GroupRights = GroupRights WHERE g.GroupID = GroupID //

DROP PROCEDURE IF EXISTS usp_GetInfoGroupByGroupID //
CREATE PROCEDURE usp_GetInfoGroupByGroupID(IN GroupID INT)
  SELECT * FROM tblGroup g WHERE g.GroupID = GroupID //

DROP PROCEDURE IF EXISTS usp_GetInfoUserByGroupID //
CREATE PROCEDURE usp_GetInfoUserByGroupID(IN FK_GroupID INT)
  SELECT * FROM tblUser u WHERE u.FK_GroupID = FK_GroupID ORDER BY u.UserID //

DROP PROCEDURE IF EXISTS usp_GetInfoUserByGroupIDAndUserName //
CREATE PROCEDURE usp_GetInfoUserByGroupIDAndUserName(IN FK_GroupID INT, IN UserName VARCHAR(100))
  SELECT * FROM tblUser u WHERE u.FK_GroupID = FK_GroupID AND u.UserName = UserName //

DROP PROCEDURE IF EXISTS usp_GetUserAndGroup //
CREATE PROCEDURE usp_GetUserAndGroup()
  SELECT u.*, g.GroupName, g.GroupWelcomeMessage, g.GroupRights
  FROM tblUser u JOIN tblGroup g ON g.GroupID = u.FK_GroupID ORDER BY u.UserID //

-- Stations and sensors

DROP PROCEDURE IF EXISTS usp_GetStationInfo_Load //
CREATE PROCEDURE usp_GetStationInfo_Load()
  SELECT WMOCode, StationName, GPSLongitude, GPSLatitude FROM tblStation ORDER BY WMOCode //

DROP PROCEDURE IF EXISTS usp_GetStationWMOCodeForDailyGenerateService //
CREATE PROCEDURE usp_GetStationWMOCodeForDailyGenerateService()
  SELECT WMOCode FROM tblStation ORDER BY WMOCode //

DROP PROCEDURE IF EXISTS usp_tbljoinSensorType_loggerModule_IsExistSensor //
CREATE PROCEDURE usp_tbljoinSensorType_loggerModule_IsExistSensor(IN aliasname VARCHAR(100), IN WMOcode VARCHAR(20))
  SELECT j.AliasName FROM tbljoinSensorType_loggerModule j WHERE j.AliasName = aliasname AND j.WMOCode = WMOcode LIMIT 1 //

-- Shared bodies of the S and F forms (Src 'S' or 'F')

DROP PROCEDURE IF EXISTS pLastTime //
CREATE PROCEDURE pLastTime(IN Src CHAR(1), IN Wmo VARCHAR(20))
  SELECT MAX(r.T) FROM vwReading r WHERE r.Src = Src AND r.WMOCode = Wmo //

DROP PROCEDURE IF EXISTS pFirstTime //
CREATE PROCEDURE pFirstTime(IN Src CHAR(1), IN Wmo VARCHAR(20))
  SELECT MIN(r.T) FROM vwReading r WHERE r.Src = Src AND r.WMOCode = Wmo //

DROP PROCEDURE IF EXISTS pAggregate //
CREATE PROCEDURE pAggregate(IN Src CHAR(1), IN Dt DATETIME, IN Wmo VARCHAR(20))
  SELECT r.SensorAliasName, MIN(r.Value) AS `Min`, MAX(r.Value) AS `Max`, AVG(r.Value) AS `Avg`
  FROM vwReading r WHERE r.Src = Src AND r.WMOCode = Wmo AND DATE(r.T) = DATE(Dt)
  GROUP BY r.SensorAliasName //

-- The day's lowest or highest (Fn 'MIN' / 'MAX') or summed (Fn 'SUM') reading of one sensor
DROP PROCEDURE IF EXISTS pDayValue //
CREATE PROCEDURE pDayValue(IN Src CHAR(1), IN Fn CHAR(3), IN Sensor VARCHAR(100), IN Dt DATETIME, IN Wmo VARCHAR(20))
  SELECT CASE Fn WHEN 'MIN' THEN MIN(r.Value) WHEN 'MAX' THEN MAX(r.Value) ELSE SUM(r.Value) END AS Value
  FROM vwReading r WHERE r.Src = Src AND r.WMOCode = Wmo AND r.SensorAliasName = Sensor AND DATE(r.T) = DATE(Dt) //

DROP PROCEDURE IF EXISTS pRadiation //
CREATE PROCEDURE pRadiation(IN Src CHAR(1), IN Wmo VARCHAR(20), IN StartDateTime DATETIME, IN EndDateTime DATETIME)
BEGIN
  IF Src = 'S' THEN
    SELECT SensorAliasName AS sensorName, Value, SampleDateTime FROM tblSampling
    WHERE WMOCode = Wmo AND SensorAliasName IN ('Radiation', 'TotalRadiation')
      AND SampleDateTime BETWEEN StartDateTime AND EndDateTime ORDER BY SampleDateTime;
  ELSE
    SELECT SensorAliasName AS sensorName, Value, FRCDateTime FROM tblFRC
    WHERE WMOCode = Wmo AND SensorAliasName IN ('Radiation', 'TotalRadiation')
      AND FRCDateTime BETWEEN StartDateTime AND EndDateTime ORDER BY FRCDateTime;
  END IF;
END //

DROP PROCEDURE IF EXISTS pRadiationDiffuse //
CREATE PROCEDURE pRadiationDiffuse(IN Src CHAR(1), IN Wmo VARCHAR(20), IN StartDateTime DATETIME, IN EndDateTime DATETIME)
  SELECT r.Value AS Radiation,
    (SELECT d.Value FROM vwReading d WHERE d.Src = Src AND d.WMOCode = Wmo AND d.SensorAliasName = 'Diffuse Radiation'
       AND d.T = r.T LIMIT 1) AS Diffused
  FROM vwReading r WHERE r.Src = Src AND r.WMOCode = Wmo AND r.SensorAliasName = 'Radiation'
    AND r.T BETWEEN StartDateTime AND EndDateTime ORDER BY r.T //

-- The direction read most often that day (ties: the lower), and the average speed read at the
-- times of those directions
DROP PROCEDURE IF EXISTS pWindPrevailing //
CREATE PROCEDURE pWindPrevailing(IN Src CHAR(1), IN Wmo VARCHAR(20), IN Dt DATETIME)
BEGIN
  DECLARE Direction DOUBLE;
  SELECT r.Value INTO Direction FROM vwReading r
  WHERE r.Src = Src AND r.WMOCode = Wmo AND r.SensorAliasName = 'Wind Direction' AND DATE(r.T) = DATE(Dt)
  GROUP BY r.Value ORDER BY COUNT(*) DESC, r.Value LIMIT 1;
  SELECT AVG(s.Value) AS windSpeed, Direction AS windDirection
  FROM vwReading s WHERE s.Src = Src AND s.WMOCode = Wmo AND s.SensorAliasName = 'Wind Speed'
    AND s.T IN (SELECT d.T FROM vwReading d WHERE d.Src = Src AND d.WMOCode = Wmo
                AND d.SensorAliasName = 'Wind Direction' AND d.Value = Direction AND DATE(d.T) = DATE(Dt))
  HAVING Direction IS NOT NULL;
END //

-- The day's highest speed, and the direction read at the earliest time of that speed
DROP PROCEDURE IF EXISTS pWindSpeedMax //
CREATE PROCEDURE pWindSpeedMax(IN Src CHAR(1), IN Wmo VARCHAR(20), IN Dt DATETIME)
BEGIN
  DECLARE Speed DOUBLE;
  DECLARE SpeedTime DATETIME;
  SELECT r.Value, r.T INTO Speed, SpeedTime FROM vwReading r
  WHERE r.Src = Src AND r.WMOCode = Wmo AND r.SensorAliasName = 'Wind Speed' AND DATE(r.T) = DATE(Dt)
  ORDER BY r.Value DESC, r.T LIMIT 1;
  SELECT 'Wind Speed' AS SensorAliasName, Speed AS Value FROM DUAL WHERE Speed IS NOT NULL
  UNION ALL
  (SELECT r.SensorAliasName, r.Value FROM vwReading r WHERE r.Src = Src AND r.WMOCode = Wmo
     AND r.SensorAliasName = 'Wind Direction' AND r.T = SpeedTime LIMIT 1);
END //

DROP PROCEDURE IF EXISTS pValuesAtHours //
CREATE PROCEDURE pValuesAtHours(IN Src CHAR(1), IN Dt DATETIME, IN Wmo VARCHAR(20))
  SELECT HOUR(r.T) AS ValueTime, MINUTE(r.T) AS MinuteTime, r.SensorAliasName, r.Value
  FROM vwReading r WHERE r.Src = Src AND r.WMOCode = Wmo AND DATE(r.T) = DATE(Dt) AND HOUR(r.T) IN (3, 9, 15)
  ORDER BY HOUR(r.T), MINUTE(r.T) //

DROP PROCEDURE IF EXISTS pWaterLevel //
CREATE PROCEDURE pWaterLevel(IN Src CHAR(1), IN Dt DATETIME)
  SELECT r.Value FROM vwReading r WHERE r.Src = Src AND r.SensorAliasName = 'Water Level' AND r.T = Dt //

-- The tblSampling forms

DROP PROCEDURE IF EXISTS usp_GetLastSampleDateTimebyWMOCode //
CREATE PROCEDURE usp_GetLastSampleDateTimebyWMOCode(IN WMOCode VARCHAR(20)) CALL pLastTime('S', WMOCode) //
DROP PROCEDURE IF EXISTS usp_tblSampling_GetFirstTime //
CREATE PROCEDURE usp_tblSampling_GetFirstTime(IN WMOCode VARCHAR(20)) CALL pFirstTime('S', WMOCode) //
DROP PROCEDURE IF EXISTS usp_tblSampling_GetAggrigateParameters //
CREATE PROCEDURE usp_tblSampling_GetAggrigateParameters(IN SampleDateTime DATETIME, IN WMOCode VARCHAR(20))
  CALL pAggregate('S', SampleDateTime, WMOCode) //
DROP PROCEDURE IF EXISTS usp_tblSampling_GetMinTemp //
CREATE PROCEDURE usp_tblSampling_GetMinTemp(IN SampleDate DATETIME, IN WMOCode VARCHAR(20))
  CALL pDayValue('S', 'MIN', 'Air Temperature', SampleDate, WMOCode) //
DROP PROCEDURE IF EXISTS usp_tblSampling_GetmaxTemp //
CREATE PROCEDURE usp_tblSampling_GetmaxTemp(IN SampleDate DATETIME, IN WMOCode VARCHAR(20))
  CALL pDayValue('S', 'MAX', 'Air Temperature', SampleDate, WMOCode) //
DROP PROCEDURE IF EXISTS usp_tblSampling_GetEvaporation //
CREATE PROCEDURE usp_tblSampling_GetEvaporation(IN SampleDate DATETIME, IN WMOCode VARCHAR(20))
  CALL pDayValue('S', 'SUM', 'Evaporation', SampleDate, WMOCode) //
DROP PROCEDURE IF EXISTS usp_tblSampling_GetRainSum //
CREATE PROCEDURE usp_tblSampling_GetRainSum(IN SampleDate DATETIME, IN WMOCode VARCHAR(20))
  CALL pDayValue('S', 'SUM', 'Rain', SampleDate, WMOCode) //
DROP PROCEDURE IF EXISTS usp_tblSampling_GetSunShine //
CREATE PROCEDURE usp_tblSampling_GetSunShine(IN SampleDateTime DATETIME, IN WMOCode VARCHAR(20))
  CALL pDayValue('S', 'SUM', 'SunShine', SampleDateTime, WMOCode) //
DROP PROCEDURE IF EXISTS usp_tblSampling_GetRadiation //
CREATE PROCEDURE usp_tblSampling_GetRadiation(IN WMOCode VARCHAR(20), IN StartDateTime DATETIME, IN EndDateTime DATETIME)
  CALL pRadiation('S', WMOCode, StartDateTime, EndDateTime) //
DROP PROCEDURE IF EXISTS usp_tblSampling_Radiation_Diffuse //
CREATE PROCEDURE usp_tblSampling_Radiation_Diffuse(IN WMOCode VARCHAR(20), IN StartDateTime DATETIME, IN EndDateTime DATETIME)
  CALL pRadiationDiffuse('S', WMOCode, StartDateTime, EndDateTime) //
DROP PROCEDURE IF EXISTS usp_tblSampling_WindPreviling //
CREATE PROCEDURE usp_tblSampling_WindPreviling(IN WMOCode VARCHAR(20), IN SampleDateTime DATETIME)
  CALL pWindPrevailing('S', WMOCode, SampleDateTime) //
DROP PROCEDURE IF EXISTS usp_tblSampling_WindSpeedMax //
CREATE PROCEDURE usp_tblSampling_WindSpeedMax(IN WMOCode VARCHAR(20), IN `DateTime` DATETIME)
  CALL pWindSpeedMax('S', WMOCode, `DateTime`) //
DROP PROCEDURE IF EXISTS usp_tblSampling_GetSensorValueByDateAndHours //
CREATE PROCEDURE usp_tblSampling_GetSensorValueByDateAndHours(IN SampleDateTime DATETIME, IN WMOCode VARCHAR(20))
  CALL pValuesAtHours('S', SampleDateTime, WMOCode) //
DROP PROCEDURE IF EXISTS usp_tblSamplings_Lambrecht_WaterLevel //
CREATE PROCEDURE usp_tblSamplings_Lambrecht_WaterLevel(IN sampleDate DATETIME) CALL pWaterLevel('S', sampleDate) //

-- The tblFRC forms

DROP PROCEDURE IF EXISTS usp_GetLastFRCDateTimebyWMOCode //
CREATE PROCEDURE usp_GetLastFRCDateTimebyWMOCode(IN WMOCode VARCHAR(20)) CALL pLastTime('F', WMOCode) //
DROP PROCEDURE IF EXISTS usp_tblFRC_GetFirstTime //
CREATE PROCEDURE usp_tblFRC_GetFirstTime(IN WMOCode VARCHAR(20)) CALL pFirstTime('F', WMOCode) //
DROP PROCEDURE IF EXISTS usp_tblFRC_GetAggrigateParameters //
CREATE PROCEDURE usp_tblFRC_GetAggrigateParameters(IN FRCDateTime DATETIME, IN WMOCode VARCHAR(20))
  CALL pAggregate('F', FRCDateTime, WMOCode) //
DROP PROCEDURE IF EXISTS usp_tblFRC_GetMinTemp //
CREATE PROCEDURE usp_tblFRC_GetMinTemp(IN FRCDate DATETIME, IN WMOCode VARCHAR(20))
  CALL pDayValue('F', 'MIN', 'Air Temperature', FRCDate, WMOCode) //
DROP PROCEDURE IF EXISTS usp_tblFRC_GetmaxTemp //
CREATE PROCEDURE usp_tblFRC_GetmaxTemp(IN FRCDate DATETIME, IN WMOCode VARCHAR(20))
  CALL pDayValue('F', 'MAX', 'Air Temperature', FRCDate, WMOCode) //
DROP PROCEDURE IF EXISTS usp_tblFRC_GetEvaporation //
CREATE PROCEDURE usp_tblFRC_GetEvaporation(IN FRCDate DATETIME, IN WMOCode VARCHAR(20))
  CALL pDayValue('F', 'SUM', 'Evaporation', FRCDate, WMOCode) //
DROP PROCEDURE IF EXISTS usp_tblFRC_GetRainSum //
CREATE PROCEDURE usp_tblFRC_GetRainSum(IN frcDate DATETIME, IN WMOCode VARCHAR(20))
  CALL pDayValue('F', 'SUM', 'Rain', frcDate, WMOCode) //
DROP PROCEDURE IF EXISTS usp_tblFRC_GetSunShine //
CREATE PROCEDURE usp_tblFRC_GetSunShine(IN FRCDateTime DATETIME, IN WMOCode VARCHAR(20))
  CALL pDayValue('F', 'SUM', 'SunShine', FRCDateTime, WMOCode) //
DROP PROCEDURE IF EXISTS usp_tblFRC_GetRadiation //
CREATE PROCEDURE usp_tblFRC_GetRadiation(IN WMOCode VARCHAR(20), IN StartDateTime DATETIME, IN EndDateTime DATETIME)
  CALL pRadiation('F', WMOCode, StartDateTime, EndDateTime) //
DROP PROCEDURE IF EXISTS usp_TblFRC_Radiation_Diffuse //
CREATE PROCEDURE usp_TblFRC_Radiation_Diffuse(IN WMOCode VARCHAR(20), IN StartDateTime DATETIME, IN EndDateTime DATETIME)
  CALL pRadiationDiffuse('F', WMOCode, StartDateTime, EndDateTime) //
DROP PROCEDURE IF EXISTS usp_tblFRC_WindPreviling //
CREATE PROCEDURE usp_tblFRC_WindPreviling(IN WMOCode VARCHAR(20), IN FRCDateTime DATETIME)
  CALL pWindPrevailing('F', WMOCode, FRCDateTime) //
DROP PROCEDURE IF EXISTS usp_tblFRC_WindSpeedMax //
CREATE PROCEDURE usp_tblFRC_WindSpeedMax(IN WMOCode VARCHAR(20), IN `DateTime` DATETIME)
  CALL pWindSpeedMax('F', WMOCode, `DateTime`) //
DROP PROCEDURE IF EXISTS usp_tblFRC_GetSensorValueByDateAndHours //
CREATE PROCEDURE usp_tblFRC_GetSensorValueByDateAndHours(IN FRCDateTime DATETIME, IN WMOCode VARCHAR(20))
  CALL pValuesAtHours('F', FRCDateTime, WMOCode) //
DROP PROCEDURE IF EXISTS usp_tblFrcs_Lambrecht_WaterLevel //
CREATE PROCEDURE usp_tblFrcs_Lambrecht_WaterLevel(IN frcDate DATETIME) CALL pWaterLevel('F', frcDate) //

DROP PROCEDURE IF EXISTS usp_tblFRC_Delete //
CREATE PROCEDURE usp_tblFRC_Delete(IN FRCDateTime DATETIME)
  DELETE FROM tblFRC WHERE tblFRC.FRCDateTime < DATE(FRCDateTime) //

-- The daily table

DROP PROCEDURE IF EXISTS usp_tblDaily_GetlastDateThatIsComplete //
CREATE PROCEDURE usp_tblDaily_GetlastDateThatIsComplete(IN WMOCode VARCHAR(20))
  SELECT MAX(d.DateTimeMilady) FROM tblDaily d WHERE d.WMOCode = WMOCode AND d.ISComplete //

DROP PROCEDURE IF EXISTS usp_tblDaily_IsDayExist //
CREATE PROCEDURE usp_tblDaily_IsDayExist(IN strDate DATETIME, IN WMOCode VARCHAR(20))
  SELECT COUNT(*) FROM tblDaily d WHERE d.WMOCode = WMOCode AND DATE(d.DateTimeMilady) = DATE(strDate) //

DROP PROCEDURE IF EXISTS usp_tblDaily_Delete //
CREATE PROCEDURE usp_tblDaily_Delete() DELETE FROM tblDaily //

DROP PROCEDURE IF EXISTS usp_tblDaily_Insert //
CREATE PROCEDURE usp_tblDaily_Insert(IN WMOCode VARCHAR(20), IN DateTimeMilady DATETIME,
  IN AirTemperatureMax FLOAT, IN AirTemperatureMin FLOAT, IN AirTemperatureAvg FLOAT,
  IN HumidityMin FLOAT, IN HumidityMax FLOAT, IN HumidityAvg FLOAT,
  IN RainSum FLOAT, IN Evaporation FLOAT, IN SunShine FLOAT, IN WSMax FLOAT, IN WDMax FLOAT,
  IN SurfaceTempMin FLOAT, IN SurfaceTempMax FLOAT,
  IN Humidity03 FLOAT, IN Humidity09 FLOAT, IN Humidity15 FLOAT,
  IN Temperature03 FLOAT, IN Temperature09 FLOAT, IN Temperature15 FLOAT,
  IN AirPressure03 FLOAT, IN AirPressure09 FLOAT, IN AirPressure15 FLOAT,
  IN QFF03 FLOAT, IN QFF09 FLOAT, IN QFF15 FLOAT, IN QFFAvg FLOAT, IN ISComplete VARCHAR(5), IN AirPressureAvg FLOAT,
  IN WetTemp03 FLOAT, IN WetTemp09 FLOAT, IN WetTemp15 FLOAT,
  IN DewPoint03 FLOAT, IN DewPoint09 FLOAT, IN DewPoint15 FLOAT,
  IN SoilTemp5 FLOAT, IN SoilTemp10 FLOAT, IN SoilTemp20 FLOAT, IN SoilTemp50 FLOAT, IN SoilTemp100 FLOAT, IN SoilTemp30 FLOAT,
  IN WetTempAvg FLOAT, IN DEWPOINTAvg FLOAT, IN Radiation FLOAT, IN WaperPressure FLOAT,
  IN WDPrevailing FLOAT, IN WSPrevailing FLOAT)
  INSERT INTO tblDaily (WMOCode, DateTimeMilady, ISComplete, AirTemperatureMax, AirTemperatureMin, AirTemperatureAvg,
    HumidityMin, HumidityMax, HumidityAvg, RainSum, Evaporation, SunShine, WSMax, WDMax, SurfaceTempMin, SurfaceTempMax,
    Humidity03, Humidity09, Humidity15, Temperature03, Temperature09, Temperature15,
    AirPressure03, AirPressure09, AirPressure15, QFF03, QFF09, QFF15, QFFAvg, AirPressureAvg,
    WetTemp03, WetTemp09, WetTemp15, DewPoint03, DewPoint09, DewPoint15,
    SoilTemp5, SoilTemp10, SoilTemp20, SoilTemp50, SoilTemp100, SoilTemp30,
    WetTempAvg, DEWPOINTAvg, Radiation, WaperPressure, WDPrevailing, WSPrevailing)
  VALUES (WMOCode, DateTimeMilady, ISComplete = 'True', AirTemperatureMax, AirTemperatureMin, AirTemperatureAvg,
    HumidityMin, HumidityMax, HumidityAvg, RainSum, Evaporation, SunShine, WSMax, WDMax, SurfaceTempMin, SurfaceTempMax,
    Humidity03, Humidity09, Humidity15, Temperature03, Temperature09, Temperature15,
    AirPressure03, AirPressure09, AirPressure15, QFF03, QFF09, QFF15, QFFAvg, AirPressureAvg,
    WetTemp03, WetTemp09, WetTemp15, DewPoint03, DewPoint09, DewPoint15,
    SoilTemp5, SoilTemp10, SoilTemp20, SoilTemp50, SoilTemp100, SoilTemp30,
    WetTempAvg, DEWPOINTAvg, Radiation, WaperPressure, WDPrevailing, WSPrevailing) //

DROP PROCEDURE IF EXISTS usp_tblDaily_UpdateTable //
CREATE PROCEDURE usp_tblDaily_UpdateTable(IN WMOCode VARCHAR(20), IN DateTimeMilady DATETIME,
  IN AirTemperatureMax FLOAT, IN AirTemperatureMin FLOAT, IN AirTemperatureAvg FLOAT,
  IN HumidityMin FLOAT, IN HumidityMax FLOAT, IN HumidityAvg FLOAT, IN WSMax FLOAT, IN WDMax FLOAT,
  IN Humidity03 FLOAT, IN Humidity09 FLOAT, IN Humidity15 FLOAT,
  IN Temperature03 FLOAT, IN Temperature09 FLOAT, IN Temperature15 FLOAT,
  IN AirPressure03 FLOAT, IN AirPressure09 FLOAT, IN AirPressure15 FLOAT,
  IN QFF03 FLOAT, IN QFF09 FLOAT, IN QFF15 FLOAT, IN QFFAvg FLOAT, IN ISComplete VARCHAR(5), IN AirPressureAvg FLOAT,
  IN WetTemp03 FLOAT, IN WetTemp09 FLOAT, IN WetTemp15 FLOAT,
  IN DewPoint03 FLOAT, IN DewPoint09 FLOAT, IN DewPoint15 FLOAT,
  IN SoilTemp5 FLOAT, IN SoilTemp10 FLOAT, IN SoilTemp20 FLOAT, IN SoilTemp50 FLOAT, IN SoilTemp100 FLOAT, IN SoilTemp30 FLOAT,
  IN WetTempAvg FLOAT, IN DEWPOINTAvg FLOAT, IN Radiation FLOAT, IN WaperPressure FLOAT,
  IN WDPrevailing FLOAT, IN WSPrevailing FLOAT)
  UPDATE tblDaily d SET d.DateTimeMilady = DateTimeMilady, d.ISComplete = (ISComplete = 'True'),
    d.AirTemperatureMax = AirTemperatureMax, d.AirTemperatureMin = AirTemperatureMin, d.AirTemperatureAvg = AirTemperatureAvg,
    d.HumidityMin = HumidityMin, d.HumidityMax = HumidityMax, d.HumidityAvg = HumidityAvg, d.WSMax = WSMax, d.WDMax = WDMax,
    d.Humidity03 = Humidity03, d.Humidity09 = Humidity09, d.Humidity15 = Humidity15,
    d.Temperature03 = Temperature03, d.Temperature09 = Temperature09, d.Temperature15 = Temperature15,
    d.AirPressure03 = AirPressure03, d.AirPressure09 = AirPressure09, d.AirPressure15 = AirPressure15,
    d.QFF03 = QFF03, d.QFF09 = QFF09, d.QFF15 = QFF15, d.QFFAvg = QFFAvg, d.AirPressureAvg = AirPressureAvg,
    d.WetTemp03 = WetTemp03, d.WetTemp09 = WetTemp09, d.WetTemp15 = WetTemp15,
    d.DewPoint03 = DewPoint03, d.DewPoint09 = DewPoint09, d.DewPoint15 = DewPoint15,
    d.SoilTemp5 = SoilTemp5, d.SoilTemp10 = SoilTemp10, d.SoilTemp20 = SoilTemp20, d.SoilTemp50 = SoilTemp50,
    d.SoilTemp100 = SoilTemp100, d.SoilTemp30 = SoilTemp30, d.WetTempAvg = WetTempAvg, d.DEWPOINTAvg = DEWPOINTAvg,
    d.Radiation = Radiation, d.WaperPressure = WaperPressure, d.WDPrevailing = WDPrevailing, d.WSPrevailing = WSPrevailing
  WHERE d.WMOCode = WMOCode AND DATE(d.DateTimeMilady) = DATE(DateTimeMilady) //

DROP PROCEDURE IF EXISTS usp_tblDaily_UpdateTable_SurfaceTemp //
CREATE PROCEDURE usp_tblDaily_UpdateTable_SurfaceTemp(IN WMOCode VARCHAR(20), IN DateTimeMilady DATETIME,
  IN SurfaceTempMin FLOAT, IN SurfaceTempMax FLOAT)
  UPDATE tblDaily d SET d.SurfaceTempMin = SurfaceTempMin, d.SurfaceTempMax = SurfaceTempMax
  WHERE d.WMOCode = WMOCode AND DATE(d.DateTimeMilady) = DATE(DateTimeMilady) //

DROP PROCEDURE IF EXISTS usp_tblDaily_UpdateTable_Rain //
CREATE PROCEDURE usp_tblDaily_UpdateTable_Rain(IN WMOCode VARCHAR(20), IN DateTimeMilady DATETIME, IN RainSum FLOAT)
  UPDATE tblDaily d SET d.RainSum = RainSum WHERE d.WMOCode = WMOCode AND DATE(d.DateTimeMilady) = DATE(DateTimeMilady) //

DROP PROCEDURE IF EXISTS usp_tblDaily_UpdateTable_Evaporation //
CREATE PROCEDURE usp_tblDaily_UpdateTable_Evaporation(IN WMOCode VARCHAR(20), IN DateTimeMilady DATETIME, IN Evaporation FLOAT)
  UPDATE tblDaily d SET d.Evaporation = Evaporation WHERE d.WMOCode = WMOCode AND DATE(d.DateTimeMilady) = DATE(DateTimeMilady) //

DROP PROCEDURE IF EXISTS usp_tblDaily_UpdateTable_SunShine //
CREATE PROCEDURE usp_tblDaily_UpdateTable_SunShine(IN WMOCode VARCHAR(20), IN DateTimeMilady DATETIME, IN SunShine FLOAT)
  UPDATE tblDaily d SET d.SunShine = SunShine WHERE d.WMOCode = WMOCode AND DATE(d.DateTimeMilady) = DATE(DateTimeMilady) //

DELIMITER ;
