-- Stand-in for the WebApi server: the central data it starts with (run once, on a new database).
-- The version UpdateTPV looks for: SELECT Version, VersionScript FROM CFG_Version WHERE Interno='TPV'.
CREATE TABLE CFG_Version (Interno TEXT PRIMARY KEY, Version TEXT NOT NULL, VersionScript INTEGER NOT NULL);
INSERT INTO CFG_Version (Interno, Version, VersionScript) VALUES ('TPV', '1.0.0.0', 1);
