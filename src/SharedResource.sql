-- The resource database that GBSDbOperation reads and writes: a .res file, or the SQL Server
-- database that an ini file's SharedResource section names.
CREATE TABLE Section (
  SectionName VARCHAR(50) NOT NULL PRIMARY KEY
);

CREATE TABLE SectionKey (
  SectionName VARCHAR(50) NOT NULL,
  SectionKey VARCHAR(50) NOT NULL,
  KeyValue VARCHAR(255),
  PRIMARY KEY (SectionName, SectionKey)
);
