-- Run in the demo resource database, after src/SharedResource.sql: the section Demo describes the
-- Access database demo.mdb in the current folder, which this script makes with a few rows.
INSERT INTO Section VALUES ('Demo');
INSERT INTO SectionKey VALUES ('Demo', 'dbtype', '1'), ('Demo', 'dbname', 'demo.mdb');

ATTACH 'demo.mdb' AS demo;
CREATE TABLE demo.Customer (Id INTEGER PRIMARY KEY, Name VARCHAR(50), City VARCHAR(50));
INSERT INTO demo.Customer VALUES (1, 'Ann Lee', 'Leeds'), (2, 'Bob Stone', 'York'), (3, 'Cy Moss', 'Bath');
