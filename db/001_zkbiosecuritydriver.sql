-- 001_ZKBioSecurityDriver (035 ZK driver, type 20000): controllers.EC_1_IP_Address/port2 = the ZKBioSecurity server,
-- controllers.password = its access token; each server door is a sub_controllers row (serial_number = the server's door id)
-- with devices I1 (door contact) and R1 (reader); hardware_properties LastReceivedEvent per door.
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS EC_1_IP_Address VARCHAR(100), ADD COLUMN IF NOT EXISTS port2 INT,
  ADD COLUMN IF NOT EXISTS password VARCHAR(255), ADD COLUMN IF NOT EXISTS description VARCHAR(100);
ALTER TABLE sub_controllers ADD COLUMN IF NOT EXISTS controller_address VARCHAR(50), ADD COLUMN IF NOT EXISTS sub_controller_address INT,
  ADD COLUMN IF NOT EXISTS description VARCHAR(100), ADD COLUMN IF NOT EXISTS poll INT, ADD COLUMN IF NOT EXISTS serial_number VARCHAR(50);
ALTER TABLE devices ADD COLUMN IF NOT EXISTS sub_controller_address VARCHAR(50), ADD COLUMN IF NOT EXISTS device_address VARCHAR(10),
  ADD COLUMN IF NOT EXISTS device VARCHAR(50), ADD COLUMN IF NOT EXISTS device_type VARCHAR(50), ADD COLUMN IF NOT EXISTS shunt_time INT,
  ADD COLUMN IF NOT EXISTS description VARCHAR(100), ADD COLUMN IF NOT EXISTS input_supervision INT, ADD COLUMN IF NOT EXISTS default_reader_mode INT;
-- What UCommon's user download reads of the shared personnel tables (their CREATE TABLE may come from another part first).
ALTER TABLE credentials ADD COLUMN IF NOT EXISTS id INT, ADD COLUMN IF NOT EXISTS mobile INT;
ALTER TABLE personnel ADD COLUMN IF NOT EXISTS company VARCHAR(100), ADD COLUMN IF NOT EXISTS address1 VARCHAR(100),
  ADD COLUMN IF NOT EXISTS title VARCHAR(100);
