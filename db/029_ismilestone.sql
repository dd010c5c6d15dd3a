-- 029_ISMilestone: the columns and tables that the ACM server reads (controllers, doors, personnel, events, notifications).
ALTER TABLE drivers ADD COLUMN IF NOT EXISTS driver_type VARCHAR(10);
ALTER TABLE events ADD COLUMN IF NOT EXISTS data VARCHAR(50), ADD COLUMN IF NOT EXISTS user_ack_date DATETIME;
ALTER TABLE alarms ADD COLUMN IF NOT EXISTS data VARCHAR(50);
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS description VARCHAR(100), ADD COLUMN IF NOT EXISTS dialect INT;
ALTER TABLE sub_controllers ADD COLUMN IF NOT EXISTS controller_address VARCHAR(50), ADD COLUMN IF NOT EXISTS description VARCHAR(100),
  ADD COLUMN IF NOT EXISTS sub_controller_type INT;
ALTER TABLE devices ADD COLUMN IF NOT EXISTS sub_controller_address VARCHAR(50), ADD COLUMN IF NOT EXISTS description VARCHAR(100),
  ADD COLUMN IF NOT EXISTS status INT, ADD COLUMN IF NOT EXISTS device_type VARCHAR(50), ADD COLUMN IF NOT EXISTS reader_settings VARCHAR(50),
  ADD COLUMN IF NOT EXISTS door_strike_sub_controller INT NOT NULL DEFAULT -1, ADD COLUMN IF NOT EXISTS door_strike_address INT,
  ADD COLUMN IF NOT EXISTS door_contact_sub_controller INT NOT NULL DEFAULT -1, ADD COLUMN IF NOT EXISTS rex1_sub_controller INT NOT NULL DEFAULT -1,
  ADD COLUMN IF NOT EXISTS rex2_sub_controller INT NOT NULL DEFAULT -1;
ALTER TABLE personnel ADD COLUMN IF NOT EXISTS photo VARCHAR(255);
CREATE TABLE IF NOT EXISTS notifications (id INT AUTO_INCREMENT PRIMARY KEY, command VARCHAR(50), record_id DOUBLE);
