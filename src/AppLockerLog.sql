CREATE TABLE Events (
    ID INTEGER NOT NULL,
    TimeCreated DATETIME,
    Machinename VARCHAR(255),
    TargetUser VARCHAR(255),
    Logname VARCHAR(255),
    LevelDisplayname VARCHAR(50),
    EventID INTEGER,
    Description VARCHAR(255),
    PolicyName VARCHAR(255),
    RuleName VARCHAR(255),
    TargetProcessId INTEGER,
    FilePath VARCHAR(255),
    FileHash VARCHAR(255),
    Fqbn VARCHAR(255),
    CONSTRAINT PK_Events PRIMARY KEY (ID)
);
CREATE INDEX IX_Events_Machinename_Logname_TimeCreated ON Events (Machinename, Logname, TimeCreated);
