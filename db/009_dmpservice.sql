-- DMPService (009): the columns and tables its jobs read and write, beyond 008's (MariaDB).
ALTER TABLE drivers ADD COLUMN IF NOT EXISTS driver_type VARCHAR(10), ADD COLUMN IF NOT EXISTS status INT,
  ADD COLUMN IF NOT EXISTS description VARCHAR(100);
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS description VARCHAR(100), ADD COLUMN IF NOT EXISTS max_events INT,
  ADD COLUMN IF NOT EXISTS password VARCHAR(50), ADD COLUMN IF NOT EXISTS baud_rate INT, ADD COLUMN IF NOT EXISTS Poll_Delay INT,
  ADD COLUMN IF NOT EXISTS retry_count INT, ADD COLUMN IF NOT EXISTS model VARCHAR(50),
  ADD COLUMN IF NOT EXISTS ec_1_physical_address VARCHAR(50), ADD COLUMN IF NOT EXISTS dialect INT, ADD COLUMN IF NOT EXISTS cstatus INT;
ALTER TABLE devices ADD COLUMN IF NOT EXISTS description VARCHAR(100), ADD COLUMN IF NOT EXISTS enabled INT,
  ADD COLUMN IF NOT EXISTS device VARCHAR(50), ADD COLUMN IF NOT EXISTS device_type VARCHAR(50), ADD COLUMN IF NOT EXISTS alarm_message VARCHAR(255);
ALTER TABLE event_descriptions ADD COLUMN IF NOT EXISTS description VARCHAR(100), ADD COLUMN IF NOT EXISTS alarm_message VARCHAR(255),
  ADD COLUMN IF NOT EXISTS triggerred INT;
CREATE TABLE IF NOT EXISTS secured_areas (address VARCHAR(50) NOT NULL, id INT NOT NULL, description VARCHAR(100), PRIMARY KEY (address, id));
ALTER TABLE secured_areas ADD COLUMN IF NOT EXISTS time_schedule INT NOT NULL DEFAULT 0;
CREATE TABLE IF NOT EXISTS triggers (id INT AUTO_INCREMENT PRIMARY KEY, event_id VARCHAR(10), controller_address VARCHAR(50),
  macro_id INT, time_schedule INT);
-- The panel events the driver logs (log type 103: log and display).
INSERT IGNORE INTO event_descriptions (event_id, log_type, description) VALUES ('PO001', 103, 'Controller Online'),
  ('PO003', 103, 'Controller Offline'), ('SA001', 103, 'Area Armed'), ('SA002', 103, 'Area Disarmed'), ('II001', 103, 'Input Alarm'),
  ('II002', 103, 'Input Normal'), ('IO001', 103, 'Input Normal'), ('IO002', 103, 'Input On'), ('OO001', 103, 'Output Off'), ('OO002', 103, 'Output On'), ('HS001', 102, 'Driver Online'),
  ('HS002', 102, 'Driver Offline'), ('HS003', 103, 'License Exceeded');
