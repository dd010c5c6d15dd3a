-- UCommon (034): what UBaseService and UBaseAccessControlService read and write beside db/008_*.sql.
CREATE TABLE IF NOT EXISTS drivers (driver_id INT PRIMARY KEY, computer_name VARCHAR(100));
ALTER TABLE drivers ADD COLUMN IF NOT EXISTS driver_type VARCHAR(20), ADD COLUMN IF NOT EXISTS status INT,
  ADD COLUMN IF NOT EXISTS description VARCHAR(100), ADD COLUMN IF NOT EXISTS max_time_schedules INT, ADD COLUMN IF NOT EXISTS max_holidays INT;
CREATE TABLE IF NOT EXISTS controllers (address VARCHAR(50) PRIMARY KEY, poll INT DEFAULT 1);
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS cstatus INT, ADD COLUMN IF NOT EXISTS dialect INT;
CREATE TABLE IF NOT EXISTS controller_commands (id INT AUTO_INCREMENT PRIMARY KEY, address VARCHAR(50), cmd VARCHAR(255));
CREATE TABLE IF NOT EXISTS states (address VARCHAR(50) PRIMARY KEY, state INT, last_updated DATETIME);
CREATE TABLE IF NOT EXISTS states_ts (address VARCHAR(50) PRIMARY KEY, state INT, last_updated DATETIME);
CREATE TABLE IF NOT EXISTS event_descriptions (event_id VARCHAR(10) PRIMARY KEY, log_type INT, email VARCHAR(255));
ALTER TABLE event_descriptions ADD COLUMN IF NOT EXISTS description VARCHAR(255), ADD COLUMN IF NOT EXISTS alarm_message VARCHAR(255),
  ADD COLUMN IF NOT EXISTS alarm_mm INT, ADD COLUMN IF NOT EXISTS triggered INT, ADD COLUMN IF NOT EXISTS triggerred INT;
CREATE TABLE IF NOT EXISTS device_specific_logging (event_id VARCHAR(10), address VARCHAR(50), log_type INT, alarm_mm INT,
  alarm_message VARCHAR(255), email VARCHAR(255), PRIMARY KEY (event_id, address));
CREATE TABLE IF NOT EXISTS events (id INT AUTO_INCREMENT PRIMARY KEY, region_id INT, date DATETIME, time_num VARCHAR(10), time_string VARCHAR(10),
  address VARCHAR(50), address_description VARCHAR(100), device VARCHAR(50), event_id VARCHAR(10), event_description VARCHAR(100),
  name VARCHAR(100), data2 VARCHAR(255), log_type INT);
ALTER TABLE events ADD COLUMN IF NOT EXISTS group_id INT, ADD COLUMN IF NOT EXISTS pid INT;
CREATE TABLE IF NOT EXISTS alarms (id INT AUTO_INCREMENT PRIMARY KEY, date DATETIME, time_num VARCHAR(10), time_string VARCHAR(10),
  status VARCHAR(20), address VARCHAR(50), address_description VARCHAR(100), event_id VARCHAR(10), event_description VARCHAR(100),
  region_id INT, data2 VARCHAR(255), priority INT, name VARCHAR(100), alarmcount INT);
ALTER TABLE alarms ADD COLUMN IF NOT EXISTS device VARCHAR(50), ADD COLUMN IF NOT EXISTS device_type VARCHAR(50);
CREATE TABLE IF NOT EXISTS hardware_properties (address VARCHAR(50), propname VARCHAR(100), stringval VARCHAR(255), blobval LONGBLOB,
  PRIMARY KEY (address, propname));
CREATE TABLE IF NOT EXISTS sub_controllers (address VARCHAR(50) PRIMARY KEY);
CREATE TABLE IF NOT EXISTS devices (address VARCHAR(50) PRIMARY KEY, momentary_time INT);
CREATE TABLE IF NOT EXISTS regions (address VARCHAR(50) PRIMARY KEY, region_id INT);
CREATE TABLE IF NOT EXISTS region_descriptions (region_id INT PRIMARY KEY, description VARCHAR(100));
CREATE TABLE IF NOT EXISTS global_settings (gid INT NOT NULL, mField VARCHAR(100) NOT NULL, mValue VARCHAR(255), PRIMARY KEY (gid, mField));
CREATE TABLE IF NOT EXISTS macros (id INT AUTO_INCREMENT PRIMARY KEY, controller_address VARCHAR(50), macro_id INT, command INT, message VARCHAR(100));
CREATE TABLE IF NOT EXISTS credentials (id INT AUTO_INCREMENT PRIMARY KEY, record_id INT, record_number INT, facility_code INT, mobile INT,
  UNIQUE KEY (record_id, record_number));
CREATE TABLE IF NOT EXISTS personnel (id INT AUTO_INCREMENT PRIMARY KEY, first_name VARCHAR(50), last_name VARCHAR(50), e_mail VARCHAR(100),
  photo VARCHAR(255), user_flag INT, modified_date DATETIME, company VARCHAR(100), address1 VARCHAR(100), title VARCHAR(100));
