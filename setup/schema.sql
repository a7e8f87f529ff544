-- MySQL schema of the tables the sync reads and writes (plainest working form). Time columns hold
-- the time of day on 1899-12-30, date columns the day, as the program writes them.
CREATE TABLE mitarb (
  Nr INT NOT NULL PRIMARY KEY,
  GoogleCalReToken VARCHAR(255),
  GoogleCalEmail VARCHAR(255)
);

CREATE TABLE stdrdwerte (
  feld VARCHAR(50) NOT NULL PRIMARY KEY,
  Wert VARCHAR(255)
);

CREATE TABLE kalendertermine (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  GUID VARCHAR(38) NOT NULL DEFAULT (UUID()),
  MitarbeiterNr INT,
  vonDatum DATETIME,
  vonZeit DATETIME,
  bisDatum DATETIME,
  bisZeit DATETIME,
  Suchbegriff VARCHAR(50),
  Beschreibung TEXT,
  Belegart VARCHAR(50),
  Meldedatum DATETIME,
  Meldezeit DATETIME,
  KzAufgabe TINYINT(1) NOT NULL DEFAULT 0,
  KzOutlookNotSync TINYINT(1) NOT NULL DEFAULT 0,
  LastUpdated DATETIME,
  GoogleUID VARCHAR(250),
  GoogleSyncTime DATETIME,
  GoogleSyncMaster VARCHAR(10),
  GoogleEditURL VARCHAR(255),
  IsRecurring TINYINT(1) NOT NULL DEFAULT 0,
  ParentRecurringGUID VARCHAR(38)
);

CREATE TABLE kalenderterminemitarbeiter (
  KalID INT NOT NULL,
  MitarbeiterNr INT NOT NULL,
  PRIMARY KEY (KalID, MitarbeiterNr)
);

CREATE TABLE kalendertermineserie (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  KalID INT,
  RecurrenceType INT,
  PatternStartDate DATETIME,
  PatternEndDate DATETIME,
  StartTime DATETIME,
  EndTime DATETIME,
  Duration INT,
  `Interval` INT,
  DayOfMonth INT,
  DayOfWeekMask INT,
  Instance INT,
  MonthOfYear INT,
  Occurrences INT,
  NoEndDate TINYINT(1) NOT NULL DEFAULT 0,
  EndOnOccurences TINYINT(1) NOT NULL DEFAULT 0,
  EndOnDate TINYINT(1) NOT NULL DEFAULT 0,
  Serientext VARCHAR(255)
);

CREATE TABLE kalendertermineserieexceptions (
  ExID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  KalID INT,
  KalGUID VARCHAR(38),
  StartDate DATETIME,
  StartTime DATETIME,
  EndDate DATETIME,
  EndTime DATETIME,
  LastUpdated DATETIME,
  Deleted TINYINT(1) NOT NULL DEFAULT 0,
  GoogleInstanceID VARCHAR(250),
  OldStartDateTime DATETIME,
  OldEndDateTime DATETIME
);
