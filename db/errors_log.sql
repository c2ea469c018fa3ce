-- MariaDB schema of database `errors_log`: the error log that errors_log() writes
-- (001_controltellatra/src/module1.vb, 005_Receiber/src/Module1.vb):
--   insert into errors_hst (fecha,hora,mensaje,evento) values ('dd/MM/yyyy','HH:mm:ss',?,?)
-- A row is written only while this schema exists. db/setup.sh drops and recreates it.

CREATE DATABASE IF NOT EXISTS errors_log CHARACTER SET utf8mb4;
USE errors_log;

CREATE TABLE errors_hst (
  fecha VARCHAR(255),
  hora VARCHAR(255),
  mensaje TEXT,
  evento VARCHAR(255)
);
