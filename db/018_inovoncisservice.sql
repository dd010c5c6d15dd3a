-- 018_InovoncisService (driver type 27000): the columns the temperature-sensor driver reads and writes.
ALTER TABLE drivers ADD COLUMN IF NOT EXISTS driver_type VARCHAR(10), ADD COLUMN IF NOT EXISTS IP_address VARCHAR(50),
  ADD COLUMN IF NOT EXISTS status INT, ADD COLUMN IF NOT EXISTS description VARCHAR(100);
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS max_events INT, ADD COLUMN IF NOT EXISTS password VARCHAR(50),
  ADD COLUMN IF NOT EXISTS baud_rate INT, ADD COLUMN IF NOT EXISTS Poll_Delay INT, ADD COLUMN IF NOT EXISTS retry_count INT,
  ADD COLUMN IF NOT EXISTS model VARCHAR(50), ADD COLUMN IF NOT EXISTS cstatus INT, ADD COLUMN IF NOT EXISTS description VARCHAR(100);
CREATE TABLE IF NOT EXISTS sub_controllers (address VARCHAR(50) PRIMARY KEY);
ALTER TABLE sub_controllers ADD COLUMN IF NOT EXISTS sub_controller_address INT, ADD COLUMN IF NOT EXISTS serial_number VARCHAR(50),
  ADD COLUMN IF NOT EXISTS description VARCHAR(100);
-- shunt_time holds a temperature sensor input's upper limit.
ALTER TABLE devices ADD COLUMN IF NOT EXISTS shunt_time INT, ADD COLUMN IF NOT EXISTS enabled INT,
  ADD COLUMN IF NOT EXISTS description VARCHAR(100), ADD COLUMN IF NOT EXISTS alarm_message VARCHAR(255);
ALTER TABLE event_descriptions ADD COLUMN IF NOT EXISTS description VARCHAR(100), ADD COLUMN IF NOT EXISTS Triggerred INT,
  ADD COLUMN IF NOT EXISTS alarm_message VARCHAR(255);
ALTER TABLE events ADD COLUMN IF NOT EXISTS data VARCHAR(50), ADD COLUMN IF NOT EXISTS group_id INT;
ALTER TABLE alarms ADD COLUMN IF NOT EXISTS device VARCHAR(50), ADD COLUMN IF NOT EXISTS device_type VARCHAR(50),
  ADD COLUMN IF NOT EXISTS data VARCHAR(50);
INSERT IGNORE INTO event_descriptions (event_id, log_type, description) VALUES ('PO001', 103, 'Controller Online'),
  ('PO003', 103, 'Controller Offline'), ('HS001', 102, 'Driver Online'), ('HS002', 102, 'Driver Offline'),
  ('HS003', 103, 'License Exceeded'), ('SE015', 103, 'Temperature Change');
