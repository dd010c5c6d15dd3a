-- 003 AssaDSR driver (035_DalleMex/src/AssaDSR): card format list and the lock serial number of a reader device.
CREATE TABLE IF NOT EXISTS vff_formats (
  format_id INT NOT NULL PRIMARY KEY,
  description VARCHAR(100)
);
ALTER TABLE devices ADD COLUMN IF NOT EXISTS ack_mm VARCHAR(100);
