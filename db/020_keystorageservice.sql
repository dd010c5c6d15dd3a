-- 020_KeyStorageService (driver type 9000): the columns the key-cabinet driver reads and writes.
ALTER TABLE drivers ADD COLUMN IF NOT EXISTS driver_type INT, ADD COLUMN IF NOT EXISTS inc_cnr_desc INT,
  ADD COLUMN IF NOT EXISTS tcp_listen_port INT, ADD COLUMN IF NOT EXISTS IP_address VARCHAR(50), ADD COLUMN IF NOT EXISTS status INT,
  ADD COLUMN IF NOT EXISTS Version VARCHAR(20);
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS description VARCHAR(100), ADD COLUMN IF NOT EXISTS poll_delay INT,
  ADD COLUMN IF NOT EXISTS dialect INT, ADD COLUMN IF NOT EXISTS max_events INT, ADD COLUMN IF NOT EXISTS password VARCHAR(255),
  ADD COLUMN IF NOT EXISTS baud_rate INT, ADD COLUMN IF NOT EXISTS retry_count INT, ADD COLUMN IF NOT EXISTS model VARCHAR(50),
  ADD COLUMN IF NOT EXISTS firmware VARCHAR(50), ADD COLUMN IF NOT EXISTS cstatus INT;
ALTER TABLE devices ADD COLUMN IF NOT EXISTS description VARCHAR(100), ADD COLUMN IF NOT EXISTS alarm_message VARCHAR(255),
  ADD COLUMN IF NOT EXISTS lpd_flag INT;
ALTER TABLE event_descriptions ADD COLUMN IF NOT EXISTS description VARCHAR(100), ADD COLUMN IF NOT EXISTS Triggerred INT;
ALTER TABLE events ADD COLUMN IF NOT EXISTS data VARCHAR(50), ADD COLUMN IF NOT EXISTS group_id INT;
ALTER TABLE alarms ADD COLUMN IF NOT EXISTS device VARCHAR(50), ADD COLUMN IF NOT EXISTS device_type VARCHAR(50),
  ADD COLUMN IF NOT EXISTS data VARCHAR(50);
ALTER TABLE devices ADD COLUMN IF NOT EXISTS Device VARCHAR(50);
ALTER TABLE personnel ADD COLUMN IF NOT EXISTS ai_id INT, ADD COLUMN IF NOT EXISTS region VARCHAR(64);
-- Who holds each key: name and time of the last check-out/check-in per asset address.
CREATE TABLE IF NOT EXISTS states_assets (address VARCHAR(50) PRIMARY KEY, name VARCHAR(100), last_updated DATETIME);
-- Access levels per region and device: which keys (asset devices) a level opens.
CREATE TABLE IF NOT EXISTS ACL (acl_id INT NOT NULL, region_id INT NOT NULL, device_address VARCHAR(50) NOT NULL, acrg_id INT,
  time_schedule INT, PRIMARY KEY (acl_id, region_id, device_address));
