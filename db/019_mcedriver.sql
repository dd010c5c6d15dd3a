-- 019_MCEDriver: controllers.Max_Cards holds an MCE controller's floor count; a Dorvevia reader controller's
-- Card_Format1-8 decode card reads; veldadex_smask.Address names the reader a card read at an MCE reader is forwarded to.
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS Max_Cards INT;
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS Card_Format5 VARCHAR(100);
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS Card_Format6 VARCHAR(100);
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS Card_Format7 VARCHAR(100);
ALTER TABLE controllers ADD COLUMN IF NOT EXISTS Card_Format8 VARCHAR(100);
ALTER TABLE veldadex_smask ADD COLUMN IF NOT EXISTS Address VARCHAR(50);
-- The MCE floor commands carry a 400-character floor mask.
ALTER TABLE controller_commands MODIFY cmd VARCHAR(1024);
