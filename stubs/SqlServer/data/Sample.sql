CREATE TABLE SOS_CT (ID int PRIMARY KEY, Name nvarchar(50), Code varchar(10), Opened datetime, Active bit);
INSERT INTO SOS_CT VALUES (1, 'Alpha', 'A1', '2024-01-15 10:30:00', 1), (2, 'Beta', NULL, NULL, 0);
CREATE TABLE SOS_CR (ID int PRIMARY KEY, CT_ID int, Amount decimal(10,2), Rate float);
INSERT INTO SOS_CR VALUES (1, 1, 125.50, 0.25), (2, 2, NULL, 1.5);
CREATE TABLE SOS_EQ (ID bigint PRIMARY KEY, Name varchar(30), Count int);
INSERT INTO SOS_EQ VALUES (1, 'Pump', 3), (2, 'Valve', NULL);
CREATE TABLE AUDIT_LOG (Entry nvarchar(100), Logged datetime);
INSERT INTO AUDIT_LOG VALUES ('created', '2024-01-01 08:00:00');
