-- Schema and sample data of the Polst call-centre database (SQLite).
CREATE TABLE users (UserID TEXT PRIMARY KEY, UserName TEXT NOT NULL UNIQUE, FullName TEXT NOT NULL, Role TEXT NOT NULL);
CREATE TABLE medicunit (MedicUnitID INTEGER PRIMARY KEY, AlsUnit TEXT NOT NULL, Active INTEGER NOT NULL);
CREATE TABLE hospital (HospitalID INTEGER PRIMARY KEY, Hospital TEXT NOT NULL, Active INTEGER NOT NULL);
CREATE TABLE nfreason (NFReasonID INTEGER PRIMARY KEY, NFReason TEXT NOT NULL, Active INTEGER NOT NULL);
CREATE TABLE callreason (CallReasonID INTEGER PRIMARY KEY, CallReason TEXT NOT NULL, Active INTEGER NOT NULL);
CREATE TABLE callstation (CallStationID INTEGER PRIMARY KEY, CallStation TEXT NOT NULL);
CREATE TABLE participant (ParticipantID INTEGER PRIMARY KEY, RegistryID TEXT, LastName TEXT NOT NULL,
  FirstName TEXT NOT NULL, MiddleName TEXT, DOB DATETIME, SSN TEXT, GenderID TEXT, Address TEXT, City TEXT,
  County TEXT, State TEXT, Zip TEXT, Resuscitation TEXT, MedicalInterventions TEXT, ArtificialNutrition TEXT,
  FormSignedOn DATETIME, Active INTEGER NOT NULL);
CREATE TABLE searchhistory (SearchHistoryID INTEGER PRIMARY KEY, UserID TEXT, SearchedAt DATETIME, Criteria TEXT);
CREATE TABLE callform (CallFormID INTEGER PRIMARY KEY, SearchStartedAt DATETIME NOT NULL, SearchEndedAt DATETIME,
  CallTakenBy TEXT NOT NULL, CallRecordedBy TEXT NOT NULL, CallTakenAt INTEGER NOT NULL DEFAULT -1,
  CallReasonID INTEGER NOT NULL DEFAULT -1, MedicUnitID INTEGER NOT NULL DEFAULT -1,
  HospitalID INTEGER NOT NULL DEFAULT -1, NFReasonID INTEGER NOT NULL DEFAULT -1, MRHConsult TEXT NOT NULL DEFAULT '',
  ParticipantFound INTEGER NOT NULL DEFAULT 0, ParticipantID INTEGER, AdditionalNotes TEXT, SearchHistoryID INTEGER NOT NULL DEFAULT -1);

INSERT INTO users VALUES ('6f1c2a3e-0b5d-4c1e-9a7f-2d8e4b6a1c01', 'admin', 'Ada Admin', 'admin'),
  ('6f1c2a3e-0b5d-4c1e-9a7f-2d8e4b6a1c02', 'carol', 'Carol Caller', 'user'),
  ('6f1c2a3e-0b5d-4c1e-9a7f-2d8e4b6a1c03', 'dave', 'Dave Dispatcher', 'user');
INSERT INTO medicunit VALUES (1, 'Medic 1', 1), (2, 'Medic 2', 1), (3, 'Medic 9 (retired)', 0);
INSERT INTO hospital VALUES (1, 'General Hospital', 1), (2, 'St. Mary''s', 1), (3, 'Old County Hospital', 0);
INSERT INTO nfreason VALUES (1, 'Not enrolled', 1), (2, 'Name misspelled', 1), (3, 'Registry offline', 0);
INSERT INTO callreason VALUES (1, 'Cardiac arrest', 1), (2, 'Hospital admission', 1), (3, 'Transfer (old)', 0);
INSERT INTO callstation VALUES (1, 'Station A'), (2, 'Station B');
INSERT INTO participant VALUES
  (1, 'R1001', 'Smith', 'John', 'Allen', '1950-03-14 00:00:00', '123-45-6789', 'M', '12 Oak St', 'Portland', 'Multnomah', 'OR', '97201', 'DNR', 'Comfort measures only', 'No', '2020-05-01 00:00:00', 1),
  (2, 'R1002', 'Smith', 'Mary', 'Ann', '1948-11-02 00:00:00', '234-56-7890', 'F', '12 Oak St', 'Portland', 'Multnomah', 'OR', '97201', 'Attempt CPR', 'Full treatment', 'Yes', '2021-02-11 00:00:00', 1),
  (3, 'R1003', 'O''Brien', 'Patrick', NULL, '1939-07-30 00:00:00', '345-67-8901', 'M', '7 Elm Ave', 'Salem', 'Marion', 'OR', '97301', 'DNR', 'Limited interventions', 'Trial period', '2019-09-20 00:00:00', 1),
  (4, 'R1004', 'Nguyen', 'Linh', 'T', '1960-01-05 00:00:00', '456-78-9012', 'F', '300 Pine Rd', 'Eugene', 'Lane', 'OR', '97401', 'Attempt CPR', 'Full treatment', 'Yes', '2022-08-15 00:00:00', 1),
  (5, 'R1005', 'Smithers', 'Waylon', NULL, '1944-04-22 00:00:00', '567-89-0123', 'M', '1 Main St', 'Bend', 'Deschutes', 'OR', '97701', 'DNR', 'Comfort measures only', 'No', '2018-03-03 00:00:00', 0);
INSERT INTO callform (SearchStartedAt, SearchEndedAt, CallTakenBy, CallRecordedBy, CallTakenAt, CallReasonID, MedicUnitID, MRHConsult, ParticipantFound, ParticipantID) VALUES
  (datetime('now', 'localtime', '-2 days'), datetime('now', 'localtime', '-2 days', '+5 minutes'), '6f1c2a3e-0b5d-4c1e-9a7f-2d8e4b6a1c02', '6f1c2a3e-0b5d-4c1e-9a7f-2d8e4b6a1c02', 1, 1, 1, 'Y', 1, 1),
  (datetime('now', 'localtime', '-1 days'), datetime('now', 'localtime', '-1 days', '+4 minutes'), '6f1c2a3e-0b5d-4c1e-9a7f-2d8e4b6a1c02', '6f1c2a3e-0b5d-4c1e-9a7f-2d8e4b6a1c02', 2, 2, 2, 'N', 0, NULL),
  (datetime('now', 'localtime', '-3 hours'), datetime('now', 'localtime', '-3 hours', '+2 minutes'), '6f1c2a3e-0b5d-4c1e-9a7f-2d8e4b6a1c03', '6f1c2a3e-0b5d-4c1e-9a7f-2d8e4b6a1c03', -1, -1, -1, '', 0, NULL);
