-- 016_OnityService (driver type 24000): the columns the lock/WAP driver reads and writes.
ALTER TABLE drivers ADD COLUMN IF NOT EXISTS driver_type VARCHAR(10), ADD COLUMN IF NOT EXISTS debug_mode INT,
  ADD COLUMN IF NOT EXISTS max_log_file_size INT;
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS max_events INT, ADD COLUMN IF NOT EXISTS password VARCHAR(50),
  ADD COLUMN IF NOT EXISTS baud_rate INT, ADD COLUMN IF NOT EXISTS Poll_Delay INT, ADD COLUMN IF NOT EXISTS retry_count INT,
  ADD COLUMN IF NOT EXISTS model VARCHAR(50), ADD COLUMN IF NOT EXISTS cstatus INT, ADD COLUMN IF NOT EXISTS broadcast INT,
  ADD COLUMN IF NOT EXISTS bio_flags INT, ADD COLUMN IF NOT EXISTS Bio_Record_Type INT;
CREATE TABLE IF NOT EXISTS channels (driver_id INT NOT NULL, channel INT NOT NULL, type INT, port INT, baud_rate INT, time_out INT,
  retry INT, PRIMARY KEY (driver_id, channel));
ALTER TABLE channels ADD COLUMN IF NOT EXISTS type INT, ADD COLUMN IF NOT EXISTS port INT, ADD COLUMN IF NOT EXISTS baud_rate INT,
  ADD COLUMN IF NOT EXISTS time_out INT, ADD COLUMN IF NOT EXISTS retry INT;
CREATE TABLE IF NOT EXISTS sub_controllers (address VARCHAR(50) PRIMARY KEY);
ALTER TABLE sub_controllers ADD COLUMN IF NOT EXISTS controller_address VARCHAR(50), ADD COLUMN IF NOT EXISTS sub_controller_address INT,
  ADD COLUMN IF NOT EXISTS heartbeat INT, ADD COLUMN IF NOT EXISTS Comm_Channel INT, ADD COLUMN IF NOT EXISTS comms_setup VARCHAR(50),
  ADD COLUMN IF NOT EXISTS description VARCHAR(100);
ALTER TABLE devices ADD COLUMN IF NOT EXISTS shunt_time INT, ADD COLUMN IF NOT EXISTS ADA_Strike_Time INT,
  ADD COLUMN IF NOT EXISTS ADA_Held_Time INT, ADD COLUMN IF NOT EXISTS reader_functions INT;
ALTER TABLE event_descriptions ADD COLUMN IF NOT EXISTS description VARCHAR(100), ADD COLUMN IF NOT EXISTS Triggerred INT;
INSERT IGNORE INTO event_descriptions (event_id, log_type, description) VALUES ('RO001', 103, 'Access Granted'),
  ('RO002', 103, 'Access Denied'), ('IO008', 103, 'Door Forced Open'), ('IO011', 103, 'Door Held Open');
