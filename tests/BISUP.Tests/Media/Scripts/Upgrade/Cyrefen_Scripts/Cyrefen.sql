-- Cyrefen database, after its restore: the upgrades that were run.
CREATE TABLE IF NOT EXISTS bi_upgrade (version text NOT NULL, installed timestamp NOT NULL DEFAULT now())
GO
INSERT INTO bi_upgrade (version) VALUES ('8.09')
GO
