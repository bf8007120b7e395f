-- TK database, first installation: the version of the TK scripts that were run.
CREATE TABLE IF NOT EXISTS tk_bi_version (version text NOT NULL, installed timestamp NOT NULL DEFAULT now())
GO
INSERT INTO tk_bi_version (version) VALUES ('8.09')
GO
