-- Tables of the metadata export file: one per table copied by clsMetaDataExport.
CREATE TABLE Sites (
SiteKey INTEGER PRIMARY KEY,
SiteDescription TEXT,
Domain TEXT,
DateAdded DATETIME,
AddedBy TEXT,
TranscriptTemplate TEXT,
SiteXML TEXT,
ModifiedDate DATETIME,
ModifiedBy TEXT,
ProServiceLock BOOLEAN,
KeepHistoryFor SMALLINT,
KeepHistoryDetailFor SMALLINT,
ToRemove BOOLEAN NOT NULL DEFAULT 0);
CREATE TABLE SiteProspectTypes (
SiteKey INTEGER,
ProspectNo SMALLINT,
ProspectName TEXT);
CREATE TABLE SiteAlerts (
SiteKey INTEGER,
AlertNo SMALLINT,
AlertDescription TEXT);
CREATE TABLE SiteImages (
ID INTEGER PRIMARY KEY,
SiteKey INTEGER,
Lang TEXT,
ImageType SMALLINT,
ImageExtension TEXT,
Base64Image TEXT);
CREATE TABLE UserGroups (
GroupID INTEGER PRIMARY KEY,
GroupName TEXT,
Department TEXT,
Admin BOOLEAN,
Supervisor BOOLEAN,
SuperAdmin BOOLEAN,
Rights TEXT,
SiteKeys TEXT,
WorkPeriodID INTEGER,
Language TEXT,
MaxChats INTEGER,
AutoAccept BOOLEAN,
XMLTag TEXT);
CREATE TABLE Users (
UserName TEXT PRIMARY KEY,
UserPassword TEXT,
FullName TEXT,
Department TEXT,
Email TEXT,
SMS TEXT,
Phone TEXT,
Admin BOOLEAN,
SuperAdmin BOOLEAN,
Rights TEXT,
WorkPeriodID INTEGER,
SkillIDList TEXT,
Lang TEXT,
MaxChats INTEGER,
AutoAcceptChats BOOLEAN,
XMLTag TEXT,
Photo TEXT,
Salt TEXT,
Flags INTEGER,
Checked BOOLEAN,
Supervisor BOOLEAN,
KeepLog BOOLEAN,
RequirePasswordReset BOOLEAN,
GroupId INTEGER,
CreatedDate DATETIME,
PasswordResetDate DATETIME,
CurrentStatus INTEGER);
CREATE TABLE UserSites (
UserName TEXT,
SiteKey INTEGER);
CREATE TABLE UserCannedResponses (
CannedID INTEGER PRIMARY KEY,
ParentCannedID INTEGER,
SkillID INTEGER,
CreatedByUser TEXT,
Dated DATETIME,
Subject TEXT,
Content TEXT,
Keywords TEXT,
Attachments TEXT);
CREATE TABLE UserCannedResponseSites (
CannedID INTEGER,
SiteKey INTEGER);
CREATE TABLE UserSkills (
SkillID INTEGER PRIMARY KEY,
ParentSkillID INTEGER,
SkillName TEXT,
Description TEXT,
Email TEXT,
CreatedByUser TEXT,
Dated DATETIME,
Keywords TEXT,
PreChatSurveyXML TEXT);
CREATE TABLE UserSkillSites (
SkillID INTEGER,
SiteKey INTEGER);
CREATE TABLE UserWorkPeriods (
WorkPeriodID INTEGER PRIMARY KEY,
Name TEXT,
Description TEXT,
CreatedByUser TEXT,
SiteKeys TEXT,
FirstPeriodStartTime TEXT,
FirstPeriodEndTime TEXT,
SecondPeriodStartTime TEXT,
SecondPeriodEndTime TEXT,
LunchPeriodStartTime TEXT,
LunchPeriodEndTime TEXT,
TimeZoneBias INTEGER,
WorkingDays TEXT);
