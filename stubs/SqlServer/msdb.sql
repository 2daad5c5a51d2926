-- Stand-in for Microsoft SQL Server: the msdb backup history tables a server keeps (the part of the
-- system database msdb that AGE reads on exit, AGE.MAIN.vb MeClose). Loaded once by stubs/services.
CREATE TABLE msdb.dbo.backupmediafamily (
    media_set_id int NOT NULL,
    family_sequence_number tinyint NOT NULL,
    physical_device_name nvarchar(260) NULL
)
GO
CREATE TABLE msdb.dbo.backupset (
    backup_set_id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    media_set_id int NOT NULL,
    database_name nvarchar(128) NULL,
    type char(1) NULL,
    backup_start_date datetime NULL,
    backup_finish_date datetime NULL
)
GO
