-- Stand-in for the SQL Server instance: schemas dbo and cdn as databases, the login, the catalog sys.objects / OBJECT_ID.
CREATE DATABASE IF NOT EXISTS dbo CHARACTER SET utf8mb4 COLLATE utf8mb4_unicode_ci;
CREATE DATABASE IF NOT EXISTS cdn CHARACTER SET utf8mb4 COLLATE utf8mb4_unicode_ci;
CREATE USER IF NOT EXISTS 'optima'@'127.0.0.1' IDENTIFIED BY 'optima';
CREATE USER IF NOT EXISTS 'optima'@'localhost' IDENTIFIED BY 'optima';
GRANT ALL PRIVILEGES ON dbo.* TO 'optima'@'127.0.0.1', 'optima'@'localhost';
GRANT ALL PRIVILEGES ON cdn.* TO 'optima'@'127.0.0.1', 'optima'@'localhost';
CREATE OR REPLACE VIEW sys.objects AS
  SELECT CRC32(LOWER(CONCAT(TABLE_SCHEMA, '.', TABLE_NAME))) AS object_id, TABLE_NAME AS name,
         TABLE_SCHEMA AS schema_name, IF(TABLE_TYPE = 'VIEW', 'V', 'U') AS type
  FROM information_schema.TABLES WHERE TABLE_SCHEMA IN ('dbo', 'cdn');
GRANT SELECT ON sys.objects TO 'optima'@'127.0.0.1', 'optima'@'localhost';
DELIMITER //
CREATE OR REPLACE FUNCTION dbo.OBJECT_ID(nazwa VARCHAR(300)) RETURNS BIGINT READS SQL DATA
BEGIN
  DECLARE n VARCHAR(300) DEFAULT LOWER(REPLACE(REPLACE(nazwa, '[', ''), ']', ''));
  DECLARE s VARCHAR(300) DEFAULT IF(n LIKE '%.%', SUBSTRING_INDEX(SUBSTRING_INDEX(n, '.', -2), '.', 1), 'dbo');
  RETURN (SELECT object_id FROM sys.objects WHERE LOWER(schema_name) = s AND LOWER(name) = SUBSTRING_INDEX(n, '.', -1));
END//
CREATE OR REPLACE FUNCTION cdn.OBJECT_ID(nazwa VARCHAR(300)) RETURNS BIGINT READS SQL DATA
  RETURN dbo.OBJECT_ID(nazwa)//
DELIMITER ;
