-- 017_AxisService (driver type 26000, Axis door controllers): the tables and columns the driver reads and writes
-- that the shared schema lacks. controllers.baud_rate holds the device's HTTP port, controllers.password the root password.
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS serial_number VARCHAR(50), ADD COLUMN IF NOT EXISTS cards_loaded INT,
  ADD COLUMN IF NOT EXISTS Area3 INT, ADD COLUMN IF NOT EXISTS Area4 INT, ADD COLUMN IF NOT EXISTS Area5 INT,
  ADD COLUMN IF NOT EXISTS Area6 INT, ADD COLUMN IF NOT EXISTS max_pin_digits INT;
ALTER TABLE devices ADD COLUMN IF NOT EXISTS anti_passback INT, ADD COLUMN IF NOT EXISTS APB_Out_Area INT,
  ADD COLUMN IF NOT EXISTS Default_Reader_Mode INT, ADD COLUMN IF NOT EXISTS default_relay_state INT,
  ADD COLUMN IF NOT EXISTS Group_ID INT, ADD COLUMN IF NOT EXISTS Time_Schedule INT, ADD COLUMN IF NOT EXISTS Event_Source VARCHAR(50);
ALTER TABLE personnel ADD COLUMN IF NOT EXISTS card_number BIGINT, ADD COLUMN IF NOT EXISTS card_number2 BIGINT,
  ADD COLUMN IF NOT EXISTS last_reader VARCHAR(50), ADD COLUMN IF NOT EXISTS last_used DATETIME;
ALTER TABLE acl ADD COLUMN IF NOT EXISTS macrg_id INT, ADD COLUMN IF NOT EXISTS alarm_area VARCHAR(64);
ALTER TABLE triggers ADD COLUMN IF NOT EXISTS description VARCHAR(255);
CREATE TABLE IF NOT EXISTS acrg (acrg_id INT NOT NULL, region_id INT NOT NULL, device_address VARCHAR(50) NOT NULL, time_schedule INT,
  PRIMARY KEY (acrg_id, region_id, device_address));
CREATE TABLE IF NOT EXISTS macrg (macrg_id INT NOT NULL, region_id INT NOT NULL, acrg_id INT NOT NULL, PRIMARY KEY (macrg_id, region_id, acrg_id));
CREATE TABLE IF NOT EXISTS macro_descriptions (macro_id INT NOT NULL, controller_address VARCHAR(50) NOT NULL, description VARCHAR(255),
  PRIMARY KEY (macro_id, controller_address));
CREATE TABLE IF NOT EXISTS alarm_integration (ai_id INT NOT NULL, reader VARCHAR(50) NOT NULL, controller_address VARCHAR(50), disarm_areas VARCHAR(255),
  PRIMARY KEY (ai_id, reader));
CREATE TABLE IF NOT EXISTS area_control (area_number INT NOT NULL, controller_address VARCHAR(50) NOT NULL, description VARCHAR(255),
  PRIMARY KEY (area_number, controller_address));
CREATE TABLE IF NOT EXISTS timeschedule_descriptions (timeschedule_id INT NOT NULL, region_id INT NOT NULL, description VARCHAR(255),
  PRIMARY KEY (timeschedule_id, region_id));
