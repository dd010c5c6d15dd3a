-- 035_DalleMex: the columns the runner and the Milestone/web video/iLoq/Torus drivers read beyond the shared core.
ALTER TABLE drivers ADD COLUMN IF NOT EXISTS driver_type VARCHAR(10), ADD COLUMN IF NOT EXISTS max_time_schedules INT,
  ADD COLUMN IF NOT EXISTS tcp_listen_port INT, ADD COLUMN IF NOT EXISTS status INT, ADD COLUMN IF NOT EXISTS description VARCHAR(100);
-- Web video cameras: the server type goes into devices.osdp.
ALTER TABLE devices ADD COLUMN IF NOT EXISTS osdp VARCHAR(10);
