-- ============================================================================================
-- FTP tasks (TaskFTP): each task's transfer settings, saved by TaskService.AddFTP/UpdateFTP/DeleteFTP
-- ============================================================================================
CREATE TABLE IF NOT EXISTS dbo.tbTaskFTP (
    TaskNameId int PRIMARY KEY REFERENCES dbo.tbTask (TaskNameId),
    UserName varchar(100), Password varchar(100), Address varchar(255), Port smallint,
    LocalPath varchar(500), RemotePath varchar(500),
    DeleteFiles boolean, ArchiveFiles boolean, OverrideExistingFiles boolean, RecreateFolderStructure boolean,
    SafeSend boolean, RunAsync boolean, AutoStart boolean,
    TransferType int, DataTransferMethod int, LogLevel int, UseSFTP boolean, SFTPCertificatePath varchar(500)
);

-- Makes the task (or finds it by name) and replaces its settings; returns its TaskNameId.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskFTP_Add(taskname varchar, taskdescription varchar, username varchar, password varchar,
    address varchar, port smallint, localpath varchar, remotepath varchar, deletefiles boolean, archivefiles boolean,
    overrideexistingfiles boolean, recreatefolderstructure boolean, safesend boolean, runasync boolean, autostart boolean,
    transfertype int, datatransfermethod int, loglevel int, usesftp boolean, sftpcertificatepath varchar)
RETURNS TABLE ("TaskNameId" int) LANGUAGE sql AS $$
    INSERT INTO dbo.tbTask (TaskName, TaskDescription) VALUES ($1, $2)
    ON CONFLICT (TaskName) DO UPDATE SET TaskDescription = excluded.TaskDescription;
    DELETE FROM dbo.tbTaskFTP f USING dbo.tbTask t WHERE f.TaskNameId = t.TaskNameId AND t.TaskName = $1;
    INSERT INTO dbo.tbTaskFTP SELECT t.TaskNameId, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19, $20
    FROM dbo.tbTask t WHERE t.TaskName = $1;
    SELECT t.TaskNameId FROM dbo.tbTask t WHERE t.TaskName = $1;
$$;

-- Renames the task and saves its settings; returns the rows changed (0: no such FTP task).
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskFTP_Update(tasknameid int, taskname varchar, taskdescription varchar, username varchar,
    password varchar, address varchar, port smallint, localpath varchar, remotepath varchar, deletefiles boolean, archivefiles boolean,
    overrideexistingfiles boolean, recreatefolderstructure boolean, safesend boolean, runasync boolean, autostart boolean,
    transfertype int, datatransfermethod int, loglevel int, usesftp boolean, sftpcertificatepath varchar)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    UPDATE dbo.tbTask t SET TaskName = $2, TaskDescription = $3 WHERE t.TaskNameId = $1;
    WITH u AS (UPDATE dbo.tbTaskFTP f SET (UserName, Password, Address, Port, LocalPath, RemotePath, DeleteFiles, ArchiveFiles,
        OverrideExistingFiles, RecreateFolderStructure, SafeSend, RunAsync, AutoStart, TransferType, DataTransferMethod, LogLevel,
        UseSFTP, SFTPCertificatePath) = ($4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19, $20, $21)
        WHERE f.TaskNameId = $1 RETURNING 1)
    SELECT count(*)::int FROM u;
$$;

-- Deletes the task of that id and name with its settings and schedule; returns the tasks deleted.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskFTP_Delete(tasknameid int, taskname varchar)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    DELETE FROM dbo.tbTaskFTP f USING dbo.tbTask t WHERE f.TaskNameId = t.TaskNameId AND t.TaskNameId = $1 AND t.TaskName = $2;
    DELETE FROM dbo.tbTaskSchedule s USING dbo.tbTask t WHERE s.TaskNameId = t.TaskNameId AND t.TaskNameId = $1 AND t.TaskName = $2;
    WITH d AS (DELETE FROM dbo.tbTask t WHERE t.TaskNameId = $1 AND t.TaskName = $2 RETURNING 1) SELECT count(*)::int FROM d;
$$;
