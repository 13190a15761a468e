-- The MariaDB databases and user that the stand-in confs (realmd.conf, mangosd.conf) and the
-- tests name: run once as root, e.g. mysql -uroot < stubs/databases.sql
CREATE DATABASE IF NOT EXISTS realmd;
CREATE DATABASE IF NOT EXISTS mangos;
CREATE DATABASE IF NOT EXISTS characters;
CREATE USER IF NOT EXISTS 'mango'@'%' IDENTIFIED BY 'mango';
CREATE USER IF NOT EXISTS 'mango'@'localhost' IDENTIFIED BY 'mango';
GRANT ALL ON realmd.* TO 'mango'@'%', 'mango'@'localhost';
GRANT ALL ON mangos.* TO 'mango'@'%', 'mango'@'localhost';
GRANT ALL ON characters.* TO 'mango'@'%', 'mango'@'localhost';
