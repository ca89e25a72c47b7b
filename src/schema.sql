CREATE TABLE SystemSettings (PageTitle TEXT, DialogTitle TEXT, DialogLogoFileName TEXT, BackgroundFileName TEXT, LoginBaseColor TEXT, LoginDialogTitleBaseColor TEXT, MaintenanceMode INTEGER, TOTPMaxClockDrift INTEGER, HOTPLookAheadWindowSize INTEGER, YubicoClientID TEXT, YubicoSecretKey TEXT, YubicoAPIUrl TEXT);
CREATE TABLE Users (UserID TEXT PRIMARY KEY, DisplayName TEXT, YubiType INTEGER, YubiTOTPTimeStep INTEGER, YubiTOTPClockDrift INTEGER, YubiHOTPUserCounter INTEGER, YubiHOTPOTPDigits INTEGER, YubiSecretKey TEXT, LastLoginDate TEXT);
CREATE TABLE Auditing (UserID TEXT, Activity TEXT, IPAddress TEXT, DateTime TEXT);
CREATE TABLE DebugInfo (Category TEXT, Message TEXT, Type TEXT, DateTime TEXT);

INSERT INTO SystemSettings VALUES ('Security', 'Security - Sign In', 'dialog_logo.png', '', '#e8e8e8', '#3a6ea5', 0, 5, 10, '1', 'Y8qJ0pHk3dE5bQ1vZr7wX2mN4sTgLc9A', 'http://127.0.0.1:8081/wsapi/2.0/verify');
INSERT INTO Users VALUES ('jsmith', 'John Smith', 0, 30, 0, 0, 6, '', NULL);
INSERT INTO Users VALUES ('corp\mjones', 'Mary Jones', 0, 30, 0, 0, 6, '', NULL);
