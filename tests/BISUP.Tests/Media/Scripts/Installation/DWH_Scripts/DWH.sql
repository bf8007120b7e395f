-- DWH database, first installation after its restore: the version of the DWH scripts that were run.
CREATE TABLE IF NOT EXISTS dbo.admin_bi_version (version text NOT NULL, installed timestamp NOT NULL DEFAULT now())
GO
INSERT INTO dbo.admin_bi_version (version) VALUES ('8.09')
GO
