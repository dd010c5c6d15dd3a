-- BoschService (006): the tables and columns its jobs read and write, beyond 008's (MariaDB).
-- Users read from the panels, per region (IS2000_Library R_Bosch/W_Bosch).
CREATE TABLE IF NOT EXISTS Bosch_Users (region INT NOT NULL, user_id INT NOT NULL, Name VARCHAR(64), Passcode VARCHAR(16),
  Master VARCHAR(32), UserGroup INT, FacilityCode INT,
  Auth1 INT, Auth2 INT, Auth3 INT, Auth4 INT, Auth5 INT, Auth6 INT, Auth7 INT, Auth8 INT, Auth9 INT, Auth10 INT, Auth11 INT,
  Auth12 INT, Auth13 INT, Auth14 INT, Auth15 INT, Auth16 INT, Auth17 INT, Auth18 INT, Auth19 INT, Auth20 INT, Auth21 INT,
  Auth22 INT, Auth23 INT, Auth24 INT, Auth25 INT, Auth26 INT, Auth27 INT, Auth28 INT, Auth29 INT, Auth30 INT, Auth31 INT,
  Auth32 INT, PRIMARY KEY (region, user_id));
CREATE TABLE IF NOT EXISTS skeds (controller_address VARCHAR(50) NOT NULL, sked_id INT NOT NULL, description VARCHAR(100),
  function_code INT, time_edit INT, Xept_Holidays INT, sunday INT, monday INT, tuesday INT, wednesday INT, thursday INT,
  friday INT, saturday INT, holiday1 INT, holiday2 INT, holiday3 INT, holiday4 INT, sked_date VARCHAR(20), sked_time VARCHAR(10),
  PRIMARY KEY (controller_address, sked_id));
CREATE TABLE IF NOT EXISTS personnel_rec (record_id INT NOT NULL, region INT NOT NULL, record_number INT, user_id INT, user_group INT,
  area1 INT, area2 INT, area3 INT, area4 INT, area5 INT, area6 INT, area7 INT, area8 INT, area9 INT, area10 INT, area11 INT,
  area12 INT, area13 INT, area14 INT, area15 INT, area16 INT, area17 INT, area18 INT, area19 INT, area20 INT, area21 INT,
  area22 INT, area23 INT, area24 INT, area25 INT, area26 INT, area27 INT, area28 INT, area29 INT, area30 INT, area31 INT,
  area32 INT, PRIMARY KEY (record_id, region));
ALTER TABLE personnel ADD COLUMN IF NOT EXISTS P_I_N VARCHAR(16), ADD COLUMN IF NOT EXISTS card_type VARCHAR(20);
ALTER TABLE credentials ADD COLUMN IF NOT EXISTS re_issue_code INT, ADD COLUMN IF NOT EXISTS hot_stamp_number VARCHAR(20);
-- The command queue length of each panel, written every pass (Scrn_Controller).
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS Queue INT;
-- The raw panel events the driver logs (BHnnn: nnn is the panel's event code; log type 103 logs and displays, 1 is an alarm).
INSERT IGNORE INTO event_descriptions (event_id, log_type, description) VALUES ('BH020', 1, 'Point Alarm'), ('BH025', 103, 'Point Unbypassed'),
  ('BH035', 103, 'Point Bypassed'), ('BH040', 103, 'Output On'), ('BH041', 103, 'Output Off'), ('BH054', 103, 'Area Armed'),
  ('BH055', 103, 'Area Disarmed'), ('BH077', 103, 'Area Bell Silenced');
