-- SQLite schema of server.dll, the settings file every part opens as a Jet database
-- (001 beside its exe, the others in %APPDATA%\tellatra\): select * from serv_com, first row.
-- campo_srv/campo_port/campo_usr/campo_psw build the MySQL connection string, lenguaje picks
-- the texts ("English" or anything else for Spanish), justphone (006) is compared with "True".
-- db/setup.sh creates the file from this schema and writes its one row.

CREATE TABLE serv_com (
  campo_srv VARCHAR(255),
  campo_port INTEGER,
  campo_usr VARCHAR(255),
  campo_psw VARCHAR(255),
  lenguaje VARCHAR(255),
  justphone BOOLEAN
);
