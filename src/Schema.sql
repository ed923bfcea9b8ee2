-- The Evlavel tables that MainWindow.ProcessTemplates reads.
CREATE TABLE [dbo].[TemplateDocuments] (
    [CODE]     NVARCHAR(50)  NOT NULL PRIMARY KEY,
    [FILEPATH] NVARCHAR(260) NULL
);

CREATE TABLE [dbo].[UNCAlias] (
    [Drive] NCHAR(1)      NOT NULL PRIMARY KEY,
    [UNC]   NVARCHAR(260) NOT NULL
);
