-- The store's database on MariaDB, reached by the data layer through the SQL Server stand-in (stubs/SqlServer).
-- Run as the server's root; stubs/start then loads the other files of this folder, in name order, into the database.
--
-- Conventions every procedure follows:
-- * A procedure declares no parameters. It reads the caller's parameters as user variables named exactly as
--   DataFunctions names them (@ID, @ProductName, ...). Strings arrive as text, integers as numbers, money as
--   en-US text ("12.50"), dates as yyyy-MM-ddTHH:mm:ss text, a flag as 1/0 (a True may arrive as -1).
-- * Flags are INT columns holding 1 or 0: the Core compares them with = 1.
-- * An insert whose new id is read ends with SELECT LAST_INSERT_ID() AS NewID.
-- * Updates and deletes end with the statement whose matched rows are the result (the stand-in reports them).
DROP DATABASE IF EXISTS ixnotro;
CREATE DATABASE ixnotro CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE USER IF NOT EXISTS 'ixnotro'@'localhost' IDENTIFIED BY 'ixnotro';
CREATE USER IF NOT EXISTS 'ixnotro'@'127.0.0.1' IDENTIFIED BY 'ixnotro';
GRANT ALL PRIVILEGES ON ixnotro.* TO 'ixnotro'@'localhost';
GRANT ALL PRIVILEGES ON ixnotro.* TO 'ixnotro'@'127.0.0.1';
FLUSH PRIVILEGES;
