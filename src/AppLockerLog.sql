CREATE TABLE Events (
    ID INTEGER NOT NULL,
    Timecreated DATETIME,
    machinename VARCHAR(255),
    Targetuser VARCHAR(255),
    Logname VARCHAR(255),
    Leveldisplayname VARCHAR(50),
    EventID INTEGER,
    Description VARCHAR(255),
    PolicyName VARCHAR(255),
    RuleName VARCHAR(255),
    TargetProcessID INTEGER,
    Filepath VARCHAR(255),
    Filehash VARCHAR(255),
    Fqbn VARCHAR(255),
    CONSTRAINT PK_Events PRIMARY KEY (ID)
);
CREATE INDEX IX_Events_machinename_Logname_Timecreated ON Events (machinename, Logname, Timecreated);
