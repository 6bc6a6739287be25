-- Schema of the SMS database (My.Settings.ConnectionStringSMS), used by clstAttachments.vb
CREATE TABLE [Attachments] (
    [AttachmentID] uniqueidentifier NOT NULL PRIMARY KEY,
    [TransactionType] nvarchar(50) NULL,
    [TransactionID] nvarchar(50) NULL,
    [FileName] nvarchar(260) NULL,
    [FileType] nvarchar(50) NULL,
    [FileIndex] int NULL,
    [CreatedDate] datetime NULL
);
