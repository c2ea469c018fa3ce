-- MariaDB schema of database `tellatra`, read off the SQL in the six parts
-- (001_controltellatra .. 006_smsmsj): only the tables and columns the code reads or writes.
-- Plain types: texts VARCHAR(255) (TEXT where they can be long), ids INT AUTO_INCREMENT where
-- the code reads/deletes by id or takes rows in insertion order. Dates and times are text
-- ('dd/MM/yyyy', 'HH:mm:ss'), as the code writes them, except the fecha of the *_hst logs,
-- which 001 (control.vb, resta_db_fecha) compares with a date in SQL.
-- Flags the code compares with "True"/"False" are VARCHAR holding 'True' / 'False'.
-- The monthly history schemas hst_<M><yyyy> are created by the code itself, not here.
-- db/setup.sh drops and recreates this database from this file.

CREATE DATABASE IF NOT EXISTS tellatra CHARACTER SET utf8mb4;
USE tellatra;

-- web-access requests (004: Frm_pri, Frm_cuentas); deleted and updated by id
CREATE TABLE accesso_php (
  id INT AUTO_INCREMENT PRIMARY KEY,
  cuenta VARCHAR(255),
  clave VARCHAR(255),
  nombres VARCHAR(255),
  apellidos VARCHAR(255),
  empresa VARCHAR(255),
  cargo VARCHAR(255),
  usuario VARCHAR(255),
  correo VARCHAR(255),
  telefono1 VARCHAR(255),
  telefono2 VARCHAR(255),
  mensaje TEXT
);

-- openings (001: Module2.apertura_CID, Module2.autotest_cierre_CID, control.*); apertura is '1' / '0'
CREATE TABLE apertura (
  cuenta_mst VARCHAR(255),
  num_part VARCHAR(255),
  apertura VARCHAR(255),
  nom_cuenta VARCHAR(255),
  particion VARCHAR(255),
  fecha VARCHAR(255),
  hora VARCHAR(255)
);

-- autotest schedule (001: Module2.alarm_CID, Module2.apertura_CID, Module2.autotest_cierre_CID, Module2.event_call_hist_dat_id, control.inactividad_autotest)
CREATE TABLE autotest (
  cuenta_mst VARCHAR(255),
  num_part VARCHAR(255),
  nom_cuenta VARCHAR(255),
  particion VARCHAR(255),
  intervalo VARCHAR(255),
  sincronico VARCHAR(255),
  hor_ini VARCHAR(255),
  fecha VARCHAR(255),
  temp1 VARCHAR(255)
);

-- backup settings (001: control.backup)
CREATE TABLE backup (
  intervalo VARCHAR(255),
  fecha VARCHAR(255),
  ubicacion_back VARCHAR(255)
);

-- closings (001: Module2.apertura_CID, Module2.autotest_cierre_CID, control.*); cierre is '1' / '0'
CREATE TABLE cierre (
  cuenta_mst VARCHAR(255),
  num_part VARCHAR(255),
  cierre VARCHAR(255),
  nom_cuenta VARCHAR(255),
  particion VARCHAR(255),
  fecha VARCHAR(255),
  hora VARCHAR(255)
);

-- clients (001, 004)
CREATE TABLE cliente (
  cuenta VARCHAR(255),
  nombre VARCHAR(255),
  estacion VARCHAR(255),
  maps_google VARCHAR(255)
);

-- mail queue: written by 001 and 004, sent in id order and deleted by id by 002
CREATE TABLE correos (
  id INT AUTO_INCREMENT PRIMARY KEY,
  cuenta VARCHAR(255),
  nom_cuenta VARCHAR(255),
  particion VARCHAR(255),
  tipo VARCHAR(255),
  prioridad VARCHAR(255),
  codigo VARCHAR(255),
  descripcion TEXT,
  num_part VARCHAR(255),
  url TEXT,
  mail VARCHAR(255),
  fecha VARCHAR(255),
  hora VARCHAR(255)
);

-- mail recipients per account (001)
CREATE TABLE correos_conf (
  id INT AUTO_INCREMENT PRIMARY KEY,
  cuenta VARCHAR(255),
  mail VARCHAR(255)
);

-- mail recipients per group (001)
CREATE TABLE correos_group_conf (
  id INT AUTO_INCREMENT PRIMARY KEY,
  grupo VARCHAR(255),
  mail VARCHAR(255)
);

-- event types per group recipient (001); id_mail is correos_group_conf.id
CREATE TABLE correos_group_tipo (
  grupo VARCHAR(255),
  id_mail INT,
  tipo VARCHAR(255)
);

-- mail log; 001 control.vb deletes rows whose fecha is older than 90 days
CREATE TABLE correos_hst (
  id INT AUTO_INCREMENT PRIMARY KEY,
  fecha DATE,
  hora VARCHAR(255),
  text TEXT
);

-- event types per account recipient (001); id_mail is correos_conf.id
CREATE TABLE correos_tipo (
  cuenta VARCHAR(255),
  id_mail INT,
  tipo VARCHAR(255)
);

-- disabled stations (001)
CREATE TABLE deshabilita_est (
  numero VARCHAR(255)
);

-- disabled accounts (001, 005)
CREATE TABLE deshabilitada (
  cuenta_mst VARCHAR(255)
);

-- stations (001)
CREATE TABLE estaciones (
  numero VARCHAR(255)
);

-- events queued for WhatsApp/Telegram, loaded for the messaging app (001: Module2.verifica_sms_mail_notify carga_db_app)
CREATE TABLE eventos_app (
  fecha VARCHAR(255),
  hora VARCHAR(255),
  cuenta VARCHAR(255),
  nom_cuenta VARCHAR(255),
  num_part VARCHAR(255),
  particion VARCHAR(255),
  codigo VARCHAR(255),
  tipo VARCHAR(255),
  descripcion TEXT
);

-- holidays (001: control.crt_aper_cie)
CREATE TABLE feriado (
  fecha_fer VARCHAR(255)
);

-- last GPS position per account / device (001: Module2.event_CID, Module2.alarm_CID)
CREATE TABLE gps_reg (
  fecha VARCHAR(255),
  hora VARCHAR(255),
  fecha_d VARCHAR(255),
  hora_d VARCHAR(255),
  nom_cuenta VARCHAR(255),
  particion VARCHAR(255),
  tipo VARCHAR(255),
  codigo VARCHAR(255),
  descripcion TEXT,
  num_part VARCHAR(255),
  cuenta_mst VARCHAR(255),
  prioridad VARCHAR(255),
  latitud VARCHAR(255),
  longitud VARCHAR(255),
  receptor VARCHAR(255),
  linea VARCHAR(255),
  id_disp VARCHAR(255)
);

-- notification groups (001: joined with grupos1 on grupos1.id_grupo = grupos.id)
CREATE TABLE grupos (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(255)
);

-- accounts of each group (001)
CREATE TABLE grupos1 (
  cuenta_mst VARCHAR(255),
  id_grupo INT
);

-- last event per account / partition (001: Module2)
CREATE TABLE hist_cuentas (
  fecha VARCHAR(255),
  hora VARCHAR(255),
  cuenta_mst VARCHAR(255),
  nom_cuenta VARCHAR(255),
  num_part VARCHAR(255),
  particion VARCHAR(255),
  codigo VARCHAR(255),
  tipo VARCHAR(255),
  descripcion TEXT
);

-- opening hours (001: Module2.fuera_apert, Module2.pasada_apert, Module2.pasada_cierre, Module2.apertura_CID, Module2.autotest_cierre_CID, control.busca_falla_retardo_cierres, control.crt_aper_cie); times 'HH:mm:ss', activo1/activo2/ret_cie_activo 'True'/'False', apertura/cierre '1'/'0'.
-- The 56 time columns are TEXT: 65 VARCHAR(255) columns would pass MariaDB's row size limit.
CREATE TABLE horario (
  cuenta_mst VARCHAR(255),
  num_part VARCHAR(255),
  nom_cuenta VARCHAR(255),
  particion VARCHAR(255),
  apertura VARCHAR(255),
  cierre VARCHAR(255),
  activo1 VARCHAR(255),
  activo2 VARCHAR(255),
  lun_ap1 TEXT,
  lun_ci1 TEXT,
  lun_ap2 TEXT,
  lun_ci2 TEXT,
  mar_ap1 TEXT,
  mar_ci1 TEXT,
  mar_ap2 TEXT,
  mar_ci2 TEXT,
  mie_ap1 TEXT,
  mie_ci1 TEXT,
  mie_ap2 TEXT,
  mie_ci2 TEXT,
  jue_ap1 TEXT,
  jue_ci1 TEXT,
  jue_ap2 TEXT,
  jue_ci2 TEXT,
  vie_ap1 TEXT,
  vie_ci1 TEXT,
  vie_ap2 TEXT,
  vie_ci2 TEXT,
  sab_ap1 TEXT,
  sab_ci1 TEXT,
  sab_ap2 TEXT,
  sab_ci2 TEXT,
  dom_ap1 TEXT,
  dom_ci1 TEXT,
  dom_ap2 TEXT,
  dom_ci2 TEXT,
  ret_ing_lun TEXT,
  ret_ing_mar TEXT,
  ret_ing_mie TEXT,
  ret_ing_jue TEXT,
  ret_ing_vie TEXT,
  ret_ing_sab TEXT,
  ret_ing_dom TEXT,
  ret_sal_lun TEXT,
  ret_sal_mar TEXT,
  ret_sal_mie TEXT,
  ret_sal_jue TEXT,
  ret_sal_vie TEXT,
  ret_sal_sab TEXT,
  ret_sal_dom TEXT,
  ret_ape_lun TEXT,
  ret_ape_mar TEXT,
  ret_ape_mie TEXT,
  ret_ape_jue TEXT,
  ret_ape_vie TEXT,
  ret_ape_sab TEXT,
  ret_ape_dom TEXT,
  ret_cie_lun TEXT,
  ret_cie_mar TEXT,
  ret_cie_mie TEXT,
  ret_cie_jue TEXT,
  ret_cie_vie TEXT,
  ret_cie_sab TEXT,
  ret_cie_dom TEXT,
  ret_cie_activo VARCHAR(255)
);

-- status lines of the SIA Ixdalin (UDP) receiver (001)
CREATE TABLE list_rec_gprs (
  trama TEXT
);

-- status lines of the SIA receiver (001)
CREATE TABLE list_rec_sia (
  trama TEXT
);

-- status lines of the Zeus receiver (001)
CREATE TABLE list_rec_zeus (
  trama TEXT
);

-- partitions (001, 005); llamada 'True'/'False', fecha_inact 'dd/MM/yyyy'
CREATE TABLE particiones (
  cuenta_mst VARCHAR(255),
  num_part VARCHAR(255),
  nom_cuenta VARCHAR(255),
  particion VARCHAR(255),
  tabla VARCHAR(255),
  llamada VARCHAR(255),
  inactividad VARCHAR(255),
  fecha_inact VARCHAR(255)
);

-- received frames: written by 005 (serial) and 001 (IP receivers), read by 001's frame loop
-- (Frm_pri.lee_tramas) in id order, which keeps the arrival order
CREATE TABLE receiber_serial (
  id INT AUTO_INCREMENT PRIMARY KEY,
  trama TEXT,
  tipo VARCHAR(255),
  canal VARCHAR(255)
);

-- SMS channel settings, first row only (001: Module2.sms_msj, module1; 006): modems 1-4 (puertoN..pin_codN),
-- HTTP gateways 5 and 6 (script1/2/3, script1_1/2_1/3_1: 006's script variables, whose loader is not
-- among the present files)
CREATE TABLE sms_conf (
  empresa VARCHAR(255),
  puerto1 VARCHAR(255),
  puerto2 VARCHAR(255),
  puerto3 VARCHAR(255),
  puerto4 VARCHAR(255),
  velocidad1 VARCHAR(255),
  velocidad2 VARCHAR(255),
  velocidad3 VARCHAR(255),
  velocidad4 VARCHAR(255),
  num_bits1 VARCHAR(255),
  num_bits2 VARCHAR(255),
  num_bits3 VARCHAR(255),
  num_bits4 VARCHAR(255),
  pariedad1 VARCHAR(255),
  pariedad2 VARCHAR(255),
  pariedad3 VARCHAR(255),
  pariedad4 VARCHAR(255),
  bits1 VARCHAR(255),
  bits2 VARCHAR(255),
  bits3 VARCHAR(255),
  bits4 VARCHAR(255),
  pin_cod1 VARCHAR(255),
  pin_cod2 VARCHAR(255),
  pin_cod3 VARCHAR(255),
  pin_cod4 VARCHAR(255),
  script1 VARCHAR(255),
  script2 VARCHAR(255),
  script3 VARCHAR(255),
  script1_1 VARCHAR(255),
  script2_1 VARCHAR(255),
  script3_1 VARCHAR(255)
);

-- SMS queues of channels 1-7 (one table each): written by 001 (sms_msj_<puerto>), taken first row
-- first (insertion order) and deleted by id by 006
CREATE TABLE sms_msj_1 (
  id INT AUTO_INCREMENT PRIMARY KEY,
  cuenta VARCHAR(255),
  nom_cuenta VARCHAR(255),
  particion VARCHAR(255),
  tipo VARCHAR(255),
  prioridad VARCHAR(255),
  codigo VARCHAR(255),
  descripcion TEXT,
  num_part VARCHAR(255),
  url TEXT,
  num_sms1 VARCHAR(255),
  fecha VARCHAR(255),
  hora VARCHAR(255)
);

CREATE TABLE sms_msj_2 (
  id INT AUTO_INCREMENT PRIMARY KEY,
  cuenta VARCHAR(255),
  nom_cuenta VARCHAR(255),
  particion VARCHAR(255),
  tipo VARCHAR(255),
  prioridad VARCHAR(255),
  codigo VARCHAR(255),
  descripcion TEXT,
  num_part VARCHAR(255),
  url TEXT,
  num_sms1 VARCHAR(255),
  fecha VARCHAR(255),
  hora VARCHAR(255)
);

CREATE TABLE sms_msj_3 (
  id INT AUTO_INCREMENT PRIMARY KEY,
  cuenta VARCHAR(255),
  nom_cuenta VARCHAR(255),
  particion VARCHAR(255),
  tipo VARCHAR(255),
  prioridad VARCHAR(255),
  codigo VARCHAR(255),
  descripcion TEXT,
  num_part VARCHAR(255),
  url TEXT,
  num_sms1 VARCHAR(255),
  fecha VARCHAR(255),
  hora VARCHAR(255)
);

CREATE TABLE sms_msj_4 (
  id INT AUTO_INCREMENT PRIMARY KEY,
  cuenta VARCHAR(255),
  nom_cuenta VARCHAR(255),
  particion VARCHAR(255),
  tipo VARCHAR(255),
  prioridad VARCHAR(255),
  codigo VARCHAR(255),
  descripcion TEXT,
  num_part VARCHAR(255),
  url TEXT,
  num_sms1 VARCHAR(255),
  fecha VARCHAR(255),
  hora VARCHAR(255)
);

CREATE TABLE sms_msj_5 (
  id INT AUTO_INCREMENT PRIMARY KEY,
  cuenta VARCHAR(255),
  nom_cuenta VARCHAR(255),
  particion VARCHAR(255),
  tipo VARCHAR(255),
  prioridad VARCHAR(255),
  codigo VARCHAR(255),
  descripcion TEXT,
  num_part VARCHAR(255),
  url TEXT,
  num_sms1 VARCHAR(255),
  fecha VARCHAR(255),
  hora VARCHAR(255)
);

CREATE TABLE sms_msj_6 (
  id INT AUTO_INCREMENT PRIMARY KEY,
  cuenta VARCHAR(255),
  nom_cuenta VARCHAR(255),
  particion VARCHAR(255),
  tipo VARCHAR(255),
  prioridad VARCHAR(255),
  codigo VARCHAR(255),
  descripcion TEXT,
  num_part VARCHAR(255),
  url TEXT,
  num_sms1 VARCHAR(255),
  fecha VARCHAR(255),
  hora VARCHAR(255)
);

CREATE TABLE sms_msj_7 (
  id INT AUTO_INCREMENT PRIMARY KEY,
  cuenta VARCHAR(255),
  nom_cuenta VARCHAR(255),
  particion VARCHAR(255),
  tipo VARCHAR(255),
  prioridad VARCHAR(255),
  codigo VARCHAR(255),
  descripcion TEXT,
  num_part VARCHAR(255),
  url TEXT,
  num_sms1 VARCHAR(255),
  fecha VARCHAR(255),
  hora VARCHAR(255)
);

-- SMS recipients per account (001); puerto is the channel 1-7
CREATE TABLE sms_msj_conf (
  id INT AUTO_INCREMENT PRIMARY KEY,
  cuenta VARCHAR(255),
  num_sms VARCHAR(255),
  puerto VARCHAR(255)
);

-- SMS recipients per group (001)
CREATE TABLE sms_msj_group_conf (
  id INT AUTO_INCREMENT PRIMARY KEY,
  grupo VARCHAR(255),
  num_sms VARCHAR(255),
  puerto VARCHAR(255)
);

-- event types per group SMS recipient (001)
CREATE TABLE sms_msj_group_tipo (
  grupo VARCHAR(255),
  id_sms INT,
  tipo VARCHAR(255)
);

-- SMS log; 001 control.vb deletes rows whose fecha is older than 90 days
CREATE TABLE sms_msj_hst (
  id INT AUTO_INCREMENT PRIMARY KEY,
  fecha DATE,
  hora VARCHAR(255),
  modem VARCHAR(255),
  text TEXT
);

-- event types per account SMS recipient (001); id_sms is sms_msj_conf.id
CREATE TABLE sms_msj_tipo (
  cuenta VARCHAR(255),
  id_sms INT,
  tipo VARCHAR(255)
);

-- SMTP settings, first row only (002); ssl_1 'True'/'False'
CREATE TABLE smtp (
  server VARCHAR(255),
  Puerto VARCHAR(255),
  correo VARCHAR(255),
  empresa VARCHAR(255),
  mensaje TEXT,
  ssl_1 VARCHAR(255),
  Usuario VARCHAR(255),
  clave VARCHAR(255)
);

-- event code tables (001: Module2, Module2.event_CID); the flags 'True'/'False'
CREATE TABLE tabla (
  tabla VARCHAR(255),
  codigo VARCHAR(255),
  tipo VARCHAR(255),
  prioridad VARCHAR(255),
  descripcion TEXT,
  procedimiento TEXT,
  no_busca_zona VARCHAR(255),
  nin_tra VARCHAR(255),
  entrada VARCHAR(255),
  salida VARCHAR(255),
  autotest VARCHAR(255)
);

-- GPRS tags (001: Module2.alarm_CID)
CREATE TABLE tag_gprs (
  tag VARCHAR(255),
  nombre VARCHAR(255)
);

-- pending incidents (001, 005); 001 control.vb deletes by indice
CREATE TABLE temporales (
  indice INT AUTO_INCREMENT PRIMARY KEY,
  fecha VARCHAR(255),
  hora VARCHAR(255),
  cuenta_mst VARCHAR(255),
  nom_cuenta VARCHAR(255),
  particion VARCHAR(255),
  tipo VARCHAR(255),
  prioridad VARCHAR(255),
  codigo VARCHAR(255),
  descripcion TEXT,
  num_part VARCHAR(255),
  color VARCHAR(255),
  estado VARCHAR(255),
  procedimiento TEXT,
  receptor VARCHAR(255),
  linea VARCHAR(255)
);

-- pending incidents kept aside (001: control.busca_falto_dlg)
CREATE TABLE temporales_bkp (
  cuenta_mst VARCHAR(255),
  nom_cuenta VARCHAR(255),
  particion VARCHAR(255),
  codigo VARCHAR(255),
  tipo VARCHAR(255)
);

-- event types offered for web access (004)
CREATE TABLE tipos (
  nombre VARCHAR(255)
);

-- panel users (001)
CREATE TABLE usuarios (
  cuenta_mst VARCHAR(255),
  num_part VARCHAR(255),
  usr VARCHAR(255),
  nombre VARCHAR(255)
);

-- accounts granted to a web user (004); id_usr is accesso_php.id
CREATE TABLE web_conf (
  id INT AUTO_INCREMENT PRIMARY KEY,
  id_usr INT,
  cuenta_mst VARCHAR(255),
  nom_cuenta VARCHAR(255)
);

-- event types granted to a web user per account (004)
CREATE TABLE web_tipo (
  id_usr INT,
  cuenta_mst VARCHAR(255),
  tipo VARCHAR(255)
);

-- WhatsApp / Telegram queue, written by 001 (no reader among the six parts)
CREATE TABLE whats_msj (
  cuenta VARCHAR(255),
  nom_cuenta VARCHAR(255),
  particion VARCHAR(255),
  tipo VARCHAR(255),
  prioridad VARCHAR(255),
  codigo VARCHAR(255),
  descripcion TEXT,
  num_part VARCHAR(255),
  url TEXT,
  fecha VARCHAR(255),
  hora VARCHAR(255),
  num_sms1 VARCHAR(255),
  service VARCHAR(255)
);

-- WhatsApp / Telegram recipients per account (001); send_* 'True'/'False'
CREATE TABLE whats_msj_conf (
  id INT AUTO_INCREMENT PRIMARY KEY,
  cuenta VARCHAR(255),
  num_sms VARCHAR(255),
  send_telegram VARCHAR(255),
  send_whatsapp VARCHAR(255)
);

-- WhatsApp / Telegram recipients per group (001)
CREATE TABLE whats_msj_group_conf (
  id INT AUTO_INCREMENT PRIMARY KEY,
  grupo VARCHAR(255),
  num_sms VARCHAR(255),
  send_telegram VARCHAR(255),
  send_whatsapp VARCHAR(255)
);

-- event types per group WhatsApp recipient (001)
CREATE TABLE whats_msj_group_tipo (
  grupo VARCHAR(255),
  id_sms INT,
  tipo VARCHAR(255)
);

-- WhatsApp log; 001 control.vb deletes rows whose fecha is older than 90 days
CREATE TABLE whats_msj_hst (
  fecha DATE
);

-- event types per account WhatsApp recipient (001); id_sms is whats_msj_conf.id
CREATE TABLE whats_msj_tipo (
  cuenta VARCHAR(255),
  id_sms INT,
  tipo VARCHAR(255)
);

-- zones (001: Module2.alarm_CID); inactiva 'True'/'False'
CREATE TABLE zonas (
  cuenta_mst VARCHAR(255),
  num_part VARCHAR(255),
  zona VARCHAR(255),
  inactiva VARCHAR(255),
  descripcion VARCHAR(255)
);
