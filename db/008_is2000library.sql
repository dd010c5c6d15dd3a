-- IS2000_Library (008): the tables and columns its jobs read and write (MariaDB, lower_case_table_names=1).
CREATE TABLE IF NOT EXISTS db_ver (id INT AUTO_INCREMENT PRIMARY KEY, rksn VARCHAR(255));
INSERT INTO db_ver (id, rksn) SELECT 1, '' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM db_ver);
CREATE TABLE IF NOT EXISTS global_settings (gid INT NOT NULL, mField VARCHAR(100) NOT NULL, mValue VARCHAR(255), PRIMARY KEY (gid, mField));
CREATE TABLE IF NOT EXISTS Backup_Info (id INT AUTO_INCREMENT PRIMARY KEY, BackupPath VARCHAR(250), Backup_Files_Keep INT, BackupTime INT,
  BackupDOW INT, ArchivePath VARCHAR(250), ArchiveTime INT, ArchiveMonths INT);
CREATE TABLE IF NOT EXISTS drivers (driver_id INT PRIMARY KEY, computer_name VARCHAR(100));
CREATE TABLE IF NOT EXISTS controllers (address VARCHAR(50) PRIMARY KEY, driver_id INT, controller_address INT, physical_address INT,
  controller_type INT, poll INT DEFAULT 1, site VARCHAR(100), channel VARCHAR(100), connection_type INT, EC_1_Name VARCHAR(100));
CREATE TABLE IF NOT EXISTS devices (address VARCHAR(50) PRIMARY KEY, door_contact_address INT, rex1_address INT, rex2_address INT, momentary_time INT);
-- What I_devices writes into the door (115), input (110), alarm point (113) and 151/315 lines.
ALTER TABLE devices ADD COLUMN IF NOT EXISTS latch_mode INT, ADD COLUMN IF NOT EXISTS offline_reader_mode INT, ADD COLUMN IF NOT EXISTS led_configuration INT,
  ADD COLUMN IF NOT EXISTS pre_alarm_time INT, ADD COLUMN IF NOT EXISTS apb_delay INT, ADD COLUMN IF NOT EXISTS apb_in_area INT,
  ADD COLUMN IF NOT EXISTS door_strike_mode INT, ADD COLUMN IF NOT EXISTS abort_delay_time INT, ADD COLUMN IF NOT EXISTS debounce_time INT,
  ADD COLUMN IF NOT EXISTS hold_time INT, ADD COLUMN IF NOT EXISTS entry_delay INT, ADD COLUMN IF NOT EXISTS exit_delay INT,
  ADD COLUMN IF NOT EXISTS lpd_limit INT, ADD COLUMN IF NOT EXISTS lpd_time INT;
CREATE TABLE IF NOT EXISTS regions (address VARCHAR(50) PRIMARY KEY, region_id INT);
CREATE TABLE IF NOT EXISTS region_descriptions (region_id INT PRIMARY KEY, description VARCHAR(100));
CREATE TABLE IF NOT EXISTS controller_commands (id INT AUTO_INCREMENT PRIMARY KEY, address VARCHAR(50), cmd VARCHAR(255));
CREATE TABLE IF NOT EXISTS workstations_cmd (id INT AUTO_INCREMENT PRIMARY KEY, description VARCHAR(100), command VARCHAR(255));
CREATE TABLE IF NOT EXISTS device_status (address VARCHAR(50) PRIMARY KEY, status INT);
CREATE TABLE IF NOT EXISTS states (address VARCHAR(50) PRIMARY KEY, state INT, last_updated DATETIME);
CREATE TABLE IF NOT EXISTS states_ts (address VARCHAR(50) PRIMARY KEY, state INT, last_updated DATETIME);
CREATE TABLE IF NOT EXISTS event_descriptions (event_id VARCHAR(10) PRIMARY KEY, log_type INT, email VARCHAR(255));
CREATE TABLE IF NOT EXISTS alarms (id INT AUTO_INCREMENT PRIMARY KEY, date DATETIME, time DATETIME, time_num VARCHAR(10), time_string VARCHAR(10),
  status VARCHAR(20), address VARCHAR(50), address_description VARCHAR(100), event_id VARCHAR(10), event_description VARCHAR(100),
  region_id INT, data2 VARCHAR(255), priority INT, name VARCHAR(100), alarmcount INT);
CREATE TABLE IF NOT EXISTS alarm_info (id INT PRIMARY KEY);
CREATE TABLE IF NOT EXISTS events (id INT AUTO_INCREMENT PRIMARY KEY, region_id INT, date DATETIME, time_num VARCHAR(10), time_string VARCHAR(10),
  address VARCHAR(50), address_description VARCHAR(100), device VARCHAR(50), event_id VARCHAR(10), event_description VARCHAR(100),
  name VARCHAR(100), data2 VARCHAR(255), log_type INT);
CREATE TABLE IF NOT EXISTS audits (id INT AUTO_INCREMENT PRIMARY KEY, date DATETIME, time DATETIME, time_num VARCHAR(10), time_string VARCHAR(10),
  module_id INT, module_description VARCHAR(255), command VARCHAR(255), data VARCHAR(255), user VARCHAR(100), computername VARCHAR(100));
CREATE TABLE IF NOT EXISTS holidays (region_id INT NOT NULL, holiday_id INT NOT NULL, holiday_date DATETIME, holiday_duration INT, holiday_type INT,
  PRIMARY KEY (region_id, holiday_id));
CREATE TABLE IF NOT EXISTS timeschedules (region_id INT NOT NULL, timeschedule_id INT NOT NULL, `interval` INT NOT NULL, begin_time INT, end_time INT,
  holiday INT, sunday INT, monday INT, tuesday INT, wednesday INT, thursday INT, friday INT, saturday INT,
  PRIMARY KEY (region_id, timeschedule_id, `interval`));
CREATE TABLE IF NOT EXISTS macros (id INT AUTO_INCREMENT PRIMARY KEY, controller_address VARCHAR(50), macro_id INT, action_prefix INT,
  address VARCHAR(50), command INT, property1 VARCHAR(50), property2 VARCHAR(50), property3 VARCHAR(50), property4 VARCHAR(50),
  property5 VARCHAR(50), property6 VARCHAR(50), message VARCHAR(100));
CREATE TABLE IF NOT EXISTS personnel_photos (file VARCHAR(255) PRIMARY KEY, blobdata LONGBLOB);
CREATE TABLE IF NOT EXISTS triggers (id INT AUTO_INCREMENT PRIMARY KEY, controller_address VARCHAR(50), trigger_id INT, event_id VARCHAR(10),
  source VARCHAR(50), property VARCHAR(50), time_schedule INT, macro_id INT, tvar1 VARCHAR(20), tvar2 VARCHAR(20), tvar3 VARCHAR(20), tvar4 VARCHAR(20));
-- The access levels' floor groups that the extended level download (Is_EAccess, Access_M, Parse_EACL) reads.
CREATE TABLE IF NOT EXISTS acl (acl_id INT NOT NULL, region_id INT NOT NULL, device_address VARCHAR(50) NOT NULL, acrg_id INT,
  time_schedule INT, PRIMARY KEY (acl_id, region_id, device_address));
ALTER TABLE acl ADD COLUMN IF NOT EXISTS floor_group_id INT;
CREATE TABLE IF NOT EXISTS floor_groups (floor_group_id INT, region_id INT, device_address VARCHAR(50), floor_address INT, timeschedule INT);
