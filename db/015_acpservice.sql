-- 015_ACPService (driver type 23000, access panels through the pull SDK): the columns the driver reads and writes.
-- controllers: EC_1_Name = panel IP, channel = COM port (RS485), connection_type 0/4 = TCP, model e.g. 'inBIO460'.
ALTER TABLE drivers ADD COLUMN IF NOT EXISTS driver_type VARCHAR(10), ADD COLUMN IF NOT EXISTS status INT,
  ADD COLUMN IF NOT EXISTS inc_cnr_desc INT, ADD COLUMN IF NOT EXISTS tcp_listen_port INT,
  ADD COLUMN IF NOT EXISTS IP_address VARCHAR(50), ADD COLUMN IF NOT EXISTS Version VARCHAR(20);
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS gmt_offset INT, ADD COLUMN IF NOT EXISTS Daylight_Saving INT,
  ADD COLUMN IF NOT EXISTS EC_1_IP_Address VARCHAR(50), ADD COLUMN IF NOT EXISTS model VARCHAR(50),
  ADD COLUMN IF NOT EXISTS password VARCHAR(255), ADD COLUMN IF NOT EXISTS Poll_Delay INT, ADD COLUMN IF NOT EXISTS retry_count INT,
  ADD COLUMN IF NOT EXISTS cstatus INT, ADD COLUMN IF NOT EXISTS firmware VARCHAR(50);
