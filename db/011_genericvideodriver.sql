-- 011_GenericVideoDriver (driver type 30304, video servers): the columns and tables the driver reads and writes.
-- controllers: EC_1_Name = server address, baud_rate = port, ec_1_physical_address = user, password; controller_type picks the
-- server type (30301 Exacq, 30304 Milestone, 30305 Dedicated, 30306 Pelco, 30307 Dallmeier, 30308 Avigilon, 30309 Genetec, 30000 Proto).
ALTER TABLE drivers ADD COLUMN IF NOT EXISTS driver_type VARCHAR(10), ADD COLUMN IF NOT EXISTS IP_address VARCHAR(50),
  ADD COLUMN IF NOT EXISTS status INT;
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS max_events INT, ADD COLUMN IF NOT EXISTS password VARCHAR(50),
  ADD COLUMN IF NOT EXISTS baud_rate INT, ADD COLUMN IF NOT EXISTS Poll_Delay INT, ADD COLUMN IF NOT EXISTS retry_count INT,
  ADD COLUMN IF NOT EXISTS model VARCHAR(50), ADD COLUMN IF NOT EXISTS cstatus INT, ADD COLUMN IF NOT EXISTS ec_1_physical_address VARCHAR(50);
-- The camera list: one sub-controller and one camera device (alarm_mm = the server's camera id) per camera.
CREATE TABLE IF NOT EXISTS sub_controllers (address VARCHAR(50) PRIMARY KEY);
ALTER TABLE sub_controllers ADD COLUMN IF NOT EXISTS controller_address VARCHAR(50), ADD COLUMN IF NOT EXISTS poll INT,
  ADD COLUMN IF NOT EXISTS sub_controller_address INT, ADD COLUMN IF NOT EXISTS sub_controller_type VARCHAR(10),
  ADD COLUMN IF NOT EXISTS description VARCHAR(100), ADD COLUMN IF NOT EXISTS comm_channel INT;
ALTER TABLE devices ADD COLUMN IF NOT EXISTS sub_controller_address VARCHAR(50), ADD COLUMN IF NOT EXISTS device_address VARCHAR(10),
  ADD COLUMN IF NOT EXISTS device_type VARCHAR(50), ADD COLUMN IF NOT EXISTS device VARCHAR(50),
  ADD COLUMN IF NOT EXISTS description VARCHAR(100), ADD COLUMN IF NOT EXISTS alarm_mm VARCHAR(100);
ALTER TABLE event_descriptions ADD COLUMN IF NOT EXISTS description VARCHAR(100);
INSERT IGNORE INTO event_descriptions (event_id, log_type, description) VALUES ('PO001', 103, 'Controller Online'),
  ('PO003', 103, 'Controller Offline'), ('RO009', 103, 'Access Granted'), ('HS001', 102, 'Driver Online'),
  ('HS002', 102, 'Driver Offline'), ('HS003', 103, 'License Exceeded');
