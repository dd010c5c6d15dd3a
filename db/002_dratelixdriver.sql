-- 002_DrateLixDriver (DalleMex Z9SDK): controller columns DrateLixDriver reads for each panel (type as UnityPanelType number).
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS password VARCHAR(255), ADD COLUMN IF NOT EXISTS sub_controller_type INT,
  ADD COLUMN IF NOT EXISTS mac_address VARCHAR(20), ADD COLUMN IF NOT EXISTS ec_1_ip_address VARCHAR(50), ADD COLUMN IF NOT EXISTS port2 INT;
-- Door locked/unlocked codes the Z9 controllers raise (without an event_descriptions row an event is not logged).
INSERT IGNORE INTO event_descriptions (event_id, log_type, description) VALUES ('RI001', 103, 'Door Locked'), ('RI003', 103, 'Door Unlocked');
