-- Schema of the IXRORIO database (My.Settings.ConnectionStringIXRORIO), used by clstGeneral.vb and SmtpEmail.vb
CREATE TABLE [Config] (
    [fldConfigKey] nvarchar(100) NOT NULL PRIMARY KEY,
    [fldConfigValue] nvarchar(4000) NULL,
    [ConfigDescription] nvarchar(255) NULL
);
