-- The tables and stored procedures behind the programs' SQL resources (MariaDB).
-- Load into an empty database: mariadb <database> < database/schema.sql

CREATE TABLE ky_Settings (
    SCWPFolder VARCHAR(500) NOT NULL DEFAULT '',
    INDEXPATH VARCHAR(500) NOT NULL DEFAULT '',
    RebuildRequested INT NOT NULL DEFAULT 0
);
INSERT INTO ky_Settings () VALUES ();

CREATE TABLE ky_Matters (
    Matter VARCHAR(50) NOT NULL PRIMARY KEY,
    ClientName VARCHAR(200),
    Description VARCHAR(500),
    User1 VARCHAR(200),
    User2 VARCHAR(200),
    User3 VARCHAR(200),
    OldRef VARCHAR(100),
    YourRef VARCHAR(100)
);

CREATE TABLE ky_Diary (
    TrackReference INT NOT NULL PRIMARY KEY,
    Matter VARCHAR(50),
    FilePath VARCHAR(1000),
    DocClass VARCHAR(50),
    DocumentClassDescription VARCHAR(200),
    IMDocID VARCHAR(50),
    DocumentSource VARCHAR(50),
    Type VARCHAR(20),
    Subject VARCHAR(500),
    Document VARCHAR(500),
    ShortText TEXT,
    ActionID INT,
    DiaryDate DATETIME,
    DocumentDate DATETIME,
    EmailAddress VARCHAR(200),
    AddressTo VARCHAR(1000),
    CurrentVersion INT,
    DocumentText LONGTEXT,
    CreatedDate DATETIME,
    AccessDate DATETIME,
    ModifyDate DATETIME,
    DATHash VARCHAR(32),
    SentDate DATETIME,
    Deleted TINYINT NOT NULL DEFAULT 0,
    FULLTEXT INDEX ftDocumentText (DocumentText)
);

CREATE TABLE ky_ReindexQueue (
    id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    TrackReference INT NOT NULL,
    FilePath VARCHAR(1000),
    Status VARCHAR(10) NOT NULL DEFAULT 'PENDING'
);

DELIMITER //

CREATE PROCEDURE ky_NETSPGetSCWPFolder()
BEGIN
    SELECT SCWPFolder FROM ky_Settings LIMIT 1;
END//

CREATE PROCEDURE ky_NETSPGetEvlavelIndex()
BEGIN
    SELECT INDEXPATH FROM ky_Settings LIMIT 1;
END//

CREATE PROCEDURE ky_NETSPRebuildRequested()
BEGIN
    SELECT RebuildRequested FROM ky_Settings LIMIT 1;
END//

-- With a path: queues each live diary row of that file, once while pending, and returns the
-- pending queue rows of the path. With '': returns at most p_Limit pending queue rows.
CREATE PROCEDURE ky_NETSPSetReindexingFlag(IN p_FilePath VARCHAR(1000), IN p_Limit INT)
BEGIN
    IF p_FilePath <> '' THEN
        INSERT INTO ky_ReindexQueue (TrackReference, FilePath)
        SELECT d.TrackReference, d.FilePath FROM ky_Diary d
        WHERE d.Deleted = 0 AND d.FilePath = p_FilePath
          AND NOT EXISTS (SELECT 1 FROM ky_ReindexQueue q
                          WHERE q.TrackReference = d.TrackReference AND q.Status = 'PENDING');
        SET p_Limit = 2147483647;
    END IF;
    SELECT q.TrackReference AS TRACKREFERENCE, q.FilePath AS FILEPATH, q.id,
           m.User1, m.User2, m.User3, m.OldRef, m.YourRef
    FROM ky_ReindexQueue q
    LEFT JOIN ky_Diary d ON d.TrackReference = q.TrackReference
    LEFT JOIN ky_Matters m ON m.Matter = d.Matter
    WHERE q.Status = 'PENDING' AND (p_FilePath = '' OR q.FilePath = p_FilePath)
    ORDER BY q.id
    LIMIT p_Limit;
END//

-- p_Docs is <Docs><TR>n</TR>...</Docs>; p_IMDocs lists document-system ids, none here.
CREATE PROCEDURE ky_NETSPGetAllDocumentsIM(IN p_IMDocs TEXT, IN p_Docs LONGTEXT)
BEGIN
    SELECT m.ClientName, m.Description AS MatterDescription, d.Matter AS MATTER, d.DocClass,
           d.IMDocID, d.TrackReference, d.FilePath, d.DocumentSource, d.Type AS TYPE,
           d.Subject, d.Document, d.ShortText, d.ActionID AS ACTIONID, d.DiaryDate,
           d.DocumentDate, d.DocumentClassDescription, d.EmailAddress AS EMAILADDRESS,
           d.AddressTo AS ADDRESSTO, d.CurrentVersion
    FROM ky_Diary d
    LEFT JOIN ky_Matters m ON m.Matter = d.Matter
    WHERE d.Deleted = 0
      AND FIND_IN_SET(d.TrackReference, REPLACE(ExtractValue(p_Docs, '/Docs/TR'), ' ', ',')) > 0;
END//

CREATE PROCEDURE ky_NETSPSetReindexingRowIndexed(IN p_id INT)
BEGIN
    UPDATE ky_ReindexQueue SET Status = 'INDEXED' WHERE id = p_id;
    SELECT id FROM ky_ReindexQueue WHERE id = p_id AND Status = 'INDEXED';
END//

CREATE PROCEDURE ky_NETSPSetReindexingRowDeleted(IN p_id INT)
BEGIN
    UPDATE ky_ReindexQueue SET Status = 'DELETED' WHERE id = p_id;
    SELECT id FROM ky_ReindexQueue WHERE id = p_id AND Status = 'DELETED';
END//

CREATE PROCEDURE ky_NETSPFlagTrackReferenceDeleted(IN p_TrackReference INT)
BEGIN
    UPDATE ky_Diary SET Deleted = 1 WHERE TrackReference = p_TrackReference;
    SELECT TrackReference FROM ky_Diary WHERE TrackReference = p_TrackReference AND Deleted = 1;
END//

CREATE PROCEDURE ky_NETSPHasDiaryFullTextIndex()
BEGIN
    SELECT COUNT(*) > 0 AS DiaryHasFullTextIndex FROM information_schema.STATISTICS
    WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'ky_Diary'
      AND COLUMN_NAME = 'DocumentText' AND INDEX_TYPE = 'FULLTEXT';
END//

-- One row more than p_Limit, so the caller can tell that more rows follow.
CREATE PROCEDURE ky_NETSPGetNextTracksForReindex(IN p_Start INT, IN p_Limit INT)
BEGIN
    DECLARE nRows INT DEFAULT p_Limit + 1;
    SELECT TrackReference, FilePath AS FILEPATH, CreatedDate, AccessDate, ModifyDate
    FROM ky_Diary
    WHERE Deleted = 0 AND FilePath IS NOT NULL AND FilePath <> '' AND TrackReference > p_Start
    ORDER BY TrackReference
    LIMIT nRows;
END//

CREATE PROCEDURE ky_NETSPUpdateTrackForReindex(IN p_TrackReference INT, IN p_Text LONGTEXT,
    IN p_Created VARCHAR(20), IN p_Accessed VARCHAR(20), IN p_Modified VARCHAR(20))
BEGIN
    UPDATE ky_Diary SET DocumentText = p_Text,
        CreatedDate = STR_TO_DATE(p_Created, '%Y%m%d %H:%i:%s'),
        AccessDate = STR_TO_DATE(p_Accessed, '%Y%m%d %H:%i:%s'),
        ModifyDate = STR_TO_DATE(p_Modified, '%Y%m%d %H:%i:%s')
    WHERE TrackReference = p_TrackReference;
END//

CREATE PROCEDURE ky_NETSPGetUnhashedMessages()
BEGIN
    SELECT TrackReference, FilePath FROM ky_Diary
    WHERE Deleted = 0 AND DATHash IS NULL AND FilePath LIKE '%.msg';
END//

CREATE PROCEDURE ky_NETSPSaveDATHash(IN p_TrackReference INT, IN p_Hash VARCHAR(32), IN p_Sent VARCHAR(20))
BEGIN
    UPDATE ky_Diary SET DATHash = p_Hash, SentDate = STR_TO_DATE(p_Sent, '%Y%m%d %H:%i:%s')
    WHERE TrackReference = p_TrackReference;
END//

DELIMITER ;
