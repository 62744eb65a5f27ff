-- Base de datos del TPV en su forma mínima: la tabla de versiones con la fila de la aplicación (Nombre NULL)
-- y una fila por plugin. El script de arranque la convierte en Data/TPV.MDF y Data/TPV_Log.LDF junto a SetupTPV.exe.
CREATE TABLE TPV_VERSION (
    Nombre nvarchar(100) NULL,
    VersionBD nvarchar(3) NOT NULL
);
INSERT INTO TPV_VERSION (Nombre, VersionBD) VALUES (NULL, '001');
