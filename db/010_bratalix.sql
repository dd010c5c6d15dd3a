-- 010_BrataLix: web-player cameras (controllers, channels, devices, hardware_properties) and the DoorDeck import
-- (global_settings from 008; personnel, personnel_properties, credentials, precision_access, sub_controllers).
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS model VARCHAR(50), ADD COLUMN IF NOT EXISTS password VARCHAR(255),
  ADD COLUMN IF NOT EXISTS card_format1 VARCHAR(100), ADD COLUMN IF NOT EXISTS ec_1_physical_address VARCHAR(255);
ALTER TABLE devices ADD COLUMN IF NOT EXISTS LocationId VARCHAR(100), ADD COLUMN IF NOT EXISTS sub_controller_address VARCHAR(50),
  ADD COLUMN IF NOT EXISTS external_id VARCHAR(100);
CREATE TABLE IF NOT EXISTS channels (driver_id INT NOT NULL, Channel INT NOT NULL, PRIMARY KEY (driver_id, Channel));
CREATE TABLE IF NOT EXISTS hardware_properties (address VARCHAR(50) NOT NULL, propName VARCHAR(100) NOT NULL, blobval LONGBLOB,
  stringval VARCHAR(255), PRIMARY KEY (address, propName));
CREATE TABLE IF NOT EXISTS sub_controllers (address VARCHAR(50) PRIMARY KEY, controller_address VARCHAR(50));
CREATE TABLE IF NOT EXISTS personnel (id INT AUTO_INCREMENT PRIMARY KEY);
ALTER TABLE personnel ADD COLUMN IF NOT EXISTS first_name VARCHAR(100), ADD COLUMN IF NOT EXISTS last_name VARCHAR(100),
  ADD COLUMN IF NOT EXISTS name VARCHAR(255), ADD COLUMN IF NOT EXISTS e_mail VARCHAR(255), ADD COLUMN IF NOT EXISTS user_flag INT DEFAULT 0,
  ADD COLUMN IF NOT EXISTS modified_date DATETIME, ADD COLUMN IF NOT EXISTS modified_by VARCHAR(100),
  ADD COLUMN IF NOT EXISTS activate_date DATETIME, ADD COLUMN IF NOT EXISTS de_activate_date DATETIME;
CREATE TABLE IF NOT EXISTS personnel_properties (personnel_id INT NOT NULL, propName VARCHAR(100) NOT NULL, stringValue VARCHAR(255),
  PRIMARY KEY (personnel_id, propName));
CREATE TABLE IF NOT EXISTS credentials (record_id INT NOT NULL, record_number INT NOT NULL, PRIMARY KEY (record_id, record_number));
ALTER TABLE credentials ADD COLUMN IF NOT EXISTS credential_number VARCHAR(50), ADD COLUMN IF NOT EXISTS facility_code VARCHAR(20),
  ADD COLUMN IF NOT EXISTS facility_code_flag INT, ADD COLUMN IF NOT EXISTS status INT, ADD COLUMN IF NOT EXISTS activate_date DATETIME,
  ADD COLUMN IF NOT EXISTS de_activate_date DATETIME, ADD COLUMN IF NOT EXISTS modified_date DATETIME;
CREATE TABLE IF NOT EXISTS precision_access (personnel_id INT NOT NULL, device_Address VARCHAR(50) NOT NULL, time_schedule INT,
  region_id INT, PRIMARY KEY (personnel_id, device_Address));
