-- The local feature store K-DB (DesktopData\K-DB.sqlite), the tables pelritoDBaccess reads and writes.
-- Create it with: sqlite3 ~/Daldarix/DesktopData/K-DB.sqlite < 001_welsaRio/src/K-DB.sql
CREATE TABLE tblFeatures (
    foid varchar(64) NOT NULL UNIQUE,
    class varchar(255),
    username varchar(255),
    job varchar(255),
    editted DateTime,
    exported int DEFAULT 0,
    attribs BLOB
);
CREATE TABLE tblJobs (
    JobName varchar(255),
    UserName varchar(255),
    JobStatus varchar(32),
    LastUpdated DateTime,
    AssignedCount int,
    RecievedCount int
);
CREATE TABLE tblUsers (
    UserName varchar(255),
    UserEmail varchar(255),
    UserFolder varchar(255),
    UserActive int DEFAULT 1
);
