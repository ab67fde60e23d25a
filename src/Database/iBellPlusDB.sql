-- The controller's database: its tables, the saved queries it runs with "EXECUTE name" (kept in
-- SavedQueries, parameters ?1, ?2, ... in the order the code adds them) and the SystemInfo row
-- it needs to start. The build makes Database/iBellPlusDB.accdb from this file.
CREATE TABLE SystemInfo (ID INTEGER PRIMARY KEY, Bell_Device_Type INTEGER, Alarm_Device_Type INTEGER,
    Relay_Port TEXT, Verifying_User BOOLEAN, Set_Mobile_Alarm BOOLEAN, Default_Term_Year INTEGER, Default_Term INTEGER);
CREATE TABLE SpecificDayOdd (Day_No INTEGER PRIMARY KEY, Bell_Settings TEXT, Settings_Adopted BOOLEAN NOT NULL DEFAULT 0, Update_Date DATETIME);
CREATE TABLE SpecificDayEven (Day_No INTEGER PRIMARY KEY, Bell_Settings TEXT, Settings_Adopted BOOLEAN NOT NULL DEFAULT 0, Update_Date DATETIME);
CREATE TABLE UserAccount (ID INTEGER PRIMARY KEY, User_Name TEXT NOT NULL, Pass_word TEXT, User_Type INTEGER);
CREATE TABLE Alarm (ID INTEGER PRIMARY KEY, Alarm_Name TEXT NOT NULL, IsBell_Alarm BOOLEAN NOT NULL, Alarm_Pattern TEXT,
    Settings_Adopted BOOLEAN NOT NULL DEFAULT 0, Update_Date DATETIME);
CREATE TABLE AlarmDrills (ID INTEGER PRIMARY KEY, Drill_Date DATETIME NOT NULL, IsBell_Alarm BOOLEAN NOT NULL, Drill_Settings TEXT,
    Settings_Adopted BOOLEAN NOT NULL DEFAULT 0, Update_Date DATETIME);
CREATE TABLE SavedQueries (Query_Name TEXT PRIMARY KEY, Query_Sql TEXT NOT NULL);

INSERT INTO SavedQueries VALUES
('spGetSystemInfo', 'SELECT * FROM SystemInfo WHERE ID = ?1'),
('spGetRowInSpecificDayEven', 'SELECT Day_No, Bell_Settings, Settings_Adopted FROM SpecificDayEven WHERE Day_No = ?1'),
('spGetRowInSpecificDayOdd', 'SELECT Day_No, Bell_Settings, Settings_Adopted FROM SpecificDayOdd WHERE Day_No = ?1'),
('spUpdateSettingsAdoptedInSpecificDayEven', 'UPDATE SpecificDayEven SET Settings_Adopted = ?2, Update_Date = ?3 WHERE Day_No = ?1'),
('spUpdateSettingsAdoptedInSpecificDayOdd', 'UPDATE SpecificDayOdd SET Settings_Adopted = ?2, Update_Date = ?3 WHERE Day_No = ?1'),
('spGetAlarmDrillByDateAndType', 'SELECT ID, IsBell_Alarm, Drill_Settings, Settings_Adopted FROM AlarmDrills WHERE date(Drill_Date) = date(?1) AND IsBell_Alarm = ?2 ORDER BY ID DESC'),
('spUpdateAlarmDrillAdopted', 'UPDATE AlarmDrills SET Settings_Adopted = ?2, Update_Date = ?3 WHERE ID = ?1'),
('spGetAllAlarms', 'SELECT Alarm_Name, IsBell_Alarm, Alarm_Pattern, Settings_Adopted FROM Alarm'),
('spUpdateAlarmAdoptedByType', 'UPDATE Alarm SET Settings_Adopted = ?2, Update_Date = ?3 WHERE IsBell_Alarm = ?1'),
('spGetUserByName', 'SELECT User_Name, Pass_word, User_Type FROM UserAccount WHERE User_Name = ?1 COLLATE NOCASE');

INSERT INTO SystemInfo VALUES (1, 3, 3, '/dev/ttyUSB9', 0, 0, 0, 0);
