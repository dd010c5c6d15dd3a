-- 014_GalteLio (driver type 21000, elevator dispatch): the columns and tables the driver reads.
-- controllers.Card_Format1-4 hold "host:port": 1 ELI primary, 2 ELI secondary, 3 RCGIF primary, 4 RCGIF secondary.
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS Card_Format1 VARCHAR(100), ADD COLUMN IF NOT EXISTS Card_Format2 VARCHAR(100),
  ADD COLUMN IF NOT EXISTS Card_Format3 VARCHAR(100), ADD COLUMN IF NOT EXISTS Card_Format4 VARCHAR(100);
-- Global masks per controller (type 0 DOP, 1 COP) and local masks (type 2 DOP, 3 COP): sf/sr/df/dr are hex floor bits.
CREATE TABLE IF NOT EXISTS veldadex_mask (id INT AUTO_INCREMENT PRIMARY KEY, controller_address VARCHAR(50), type INT, state INT,
  sf VARCHAR(100), sr VARCHAR(100), df VARCHAR(100), dr VARCHAR(100));
CREATE TABLE IF NOT EXISTS veldadex_smask (id INT AUTO_INCREMENT PRIMARY KEY, mask_enabled INT, type INT, state INT, dop_id INT,
  dop_floor_id INT, elevator_group_id INT, elevator_id INT, sf VARCHAR(100), sr VARCHAR(100), df VARCHAR(100), dr VARCHAR(100));
