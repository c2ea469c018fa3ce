-- SQLite schema of receiber.dll (%APPDATA%\tellatra\receiber.dll), opened as a Jet database
-- by 005_Receiber (dbs_receiber, rst_serial) and by 001's IP receivers (receiber_SIA.vb,
-- receiber_Zeus.vb, Receiber_SIA_Ixdalin.vb). Only the columns the code reads or writes.
-- Flags are BOOLEAN so that Mono.Data.Sqlite returns them as Boolean (the code compares them
-- with True/False or with the text "True"/"False"). Note: a flag written as the text 'True'
-- (005 Module1: update puerto set conectarN = 'True') is stored as text, which Mono.Data.Sqlite
-- reads back as False from a BOOLEAN column; 1/0 read back as True/False.
-- db/setup.sh creates the file from this schema with one row per table, everything off/empty.

-- serial ports 3-7 of 005 (frm_rec_serial*): the receiver format enabled on each port
-- (surgardN, fbiN, d6500N, siaN, ademcoN, SilentN); conectarN set by 005 Module1 on a port failure
CREATE TABLE puerto (
  conectar1 BOOLEAN,
  conectar2 BOOLEAN,
  conectar3 BOOLEAN,
  conectar4 BOOLEAN,
  conectar5 BOOLEAN,
  conectar6 BOOLEAN,
  conectar7 BOOLEAN,
  conectar8 BOOLEAN,
  -- settings of serial ports 3-7 (005 frm_rec_serial conf_puertoN): device path, baud, data bits, Parity and StopBits names
  puerto3 VARCHAR(255), velocidad3 INTEGER DEFAULT 9600, num_bits3 INTEGER DEFAULT 8, pariedad3 VARCHAR(10) DEFAULT 'None', bits3 VARCHAR(10) DEFAULT 'One',
  puerto4 VARCHAR(255), velocidad4 INTEGER DEFAULT 9600, num_bits4 INTEGER DEFAULT 8, pariedad4 VARCHAR(10) DEFAULT 'None', bits4 VARCHAR(10) DEFAULT 'One',
  puerto5 VARCHAR(255), velocidad5 INTEGER DEFAULT 9600, num_bits5 INTEGER DEFAULT 8, pariedad5 VARCHAR(10) DEFAULT 'None', bits5 VARCHAR(10) DEFAULT 'One',
  puerto6 VARCHAR(255), velocidad6 INTEGER DEFAULT 9600, num_bits6 INTEGER DEFAULT 8, pariedad6 VARCHAR(10) DEFAULT 'None', bits6 VARCHAR(10) DEFAULT 'One',
  puerto7 VARCHAR(255), velocidad7 INTEGER DEFAULT 9600, num_bits7 INTEGER DEFAULT 8, pariedad7 VARCHAR(10) DEFAULT 'None', bits7 VARCHAR(10) DEFAULT 'One',
  surgard3 BOOLEAN,
  surgard4 BOOLEAN,
  surgard5 BOOLEAN,
  surgard6 BOOLEAN,
  surgard7 BOOLEAN,
  fbi3 BOOLEAN,
  fbi4 BOOLEAN,
  fbi5 BOOLEAN,
  fbi6 BOOLEAN,
  fbi7 BOOLEAN,
  d65003 BOOLEAN,
  d65004 BOOLEAN,
  d65005 BOOLEAN,
  d65006 BOOLEAN,
  d65007 BOOLEAN,
  sia3 BOOLEAN,
  sia4 BOOLEAN,
  sia5 BOOLEAN,
  sia6 BOOLEAN,
  sia7 BOOLEAN,
  ademco3 BOOLEAN,
  ademco4 BOOLEAN,
  ademco5 BOOLEAN,
  ademco6 BOOLEAN,
  ademco7 BOOLEAN,
  Silent3 BOOLEAN,
  Silent4 BOOLEAN,
  Silent5 BOOLEAN,
  Silent6 BOOLEAN,
  Silent7 BOOLEAN
);

-- IP receivers of 001: SIA (TCP, sia_ip3 + puerto_ip3_sia), Zeus (TCP, zeus_ena + puerto_zeus),
-- SIA Ixdalin (UDP, puerto_sia_ixdalin_1 + puerto, puerto_sia_ixdalin_2 + puerto1)
CREATE TABLE puerto_ip (
  puerto VARCHAR(10),
  puerto1 VARCHAR(255),
  sia_ip3 BOOLEAN,
  puerto_ip3_sia VARCHAR(255),
  zeus_ena BOOLEAN,
  puerto_zeus VARCHAR(255),
  puerto_sia_ixdalin_1 BOOLEAN,
  puerto_sia_ixdalin_2 BOOLEAN
);
