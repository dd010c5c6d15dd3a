-- 035_DalleMex: the columns the runner and the Milestone/web video/iLoq/Torus drivers read beyond the shared core.
ALTER TABLE drivers ADD COLUMN IF NOT EXISTS driver_type VARCHAR(10), ADD COLUMN IF NOT EXISTS max_time_schedules INT,
  ADD COLUMN IF NOT EXISTS tcp_listen_port INT, ADD COLUMN IF NOT EXISTS status INT, ADD COLUMN IF NOT EXISTS description VARCHAR(100);
-- Web video cameras: the server type goes into devices.osdp.
ALTER TABLE devices ADD COLUMN IF NOT EXISTS osdp VARCHAR(10);
-- The key cabinets' event codes that no other part's file lists (without an event_descriptions row an event is not logged).
INSERT IGNORE INTO event_descriptions (event_id, log_type) VALUES ('RO061', 103), ('RO062', 103), ('PO030', 103);
