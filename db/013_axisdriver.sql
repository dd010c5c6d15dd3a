-- 013_AxisDriver (DalleMex Axis driver): access level names and acl.id read by the base's "fullacl" command, the schedule
-- description the holiday download reads, and the event codes the Axis controllers raise (without an event_descriptions
-- row an event is not logged).
CREATE TABLE IF NOT EXISTS acl_descriptions (region_id INT, acl_id INT, description VARCHAR(100), PRIMARY KEY (region_id, acl_id));
CREATE TABLE IF NOT EXISTS acl (acl_id INT NOT NULL, region_id INT NOT NULL, device_address VARCHAR(50) NOT NULL, acrg_id INT,
  time_schedule INT, PRIMARY KEY (acl_id, region_id, device_address));
ALTER TABLE acl ADD COLUMN IF NOT EXISTS id INT AUTO_INCREMENT UNIQUE;
ALTER TABLE timeschedules ADD COLUMN IF NOT EXISTS description VARCHAR(100);
INSERT IGNORE INTO event_descriptions (event_id, log_type) VALUES ('PO010', 103), ('PO011', 103), ('RO003', 103), ('RO005', 103),
  ('RO009', 103), ('RO013', 103), ('RO017', 103), ('RO022', 103), ('RO024', 103), ('RO026', 103), ('RO028', 103), ('RO030', 103),
  ('RO040', 103), ('IO008', 103), ('IO009', 103), ('IO011', 103), ('IO012', 103), ('IO013', 103), ('IO014', 103), ('OO003', 103),
  ('OO004', 103), ('OO006', 103), ('OO007', 103), ('OO008', 103), ('OO009', 103), ('RI002', 103), ('RI004', 103), ('RI005', 103),
  ('RI006', 103), ('RI007', 103), ('RI008', 103), ('RI010', 103), ('SE060', 103), ('SE061', 103), ('SE062', 103), ('SE063', 103),
  ('SE064', 103), ('SE065', 103), ('SE066', 103), ('SE067', 103), ('SE068', 103), ('SE069', 103);
