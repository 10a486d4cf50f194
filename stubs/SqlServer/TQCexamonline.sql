-- The central exam database (SQL Server) as the stand-in holds it: a SQLite file made from this schema by the build
-- (JetDatabase items), with the tables and columns the code's SQL reads and writes. Dates the code writes as text
-- (ExamDate) are kept as 'yyyy/MM/dd'.
CREATE TABLE ExamPlace (ExamPlaceNo NVARCHAR(7) NOT NULL, ExamPlaceName NVARCHAR(50), IsExamplace BIT DEFAULT 1);
CREATE TABLE ExamMT (ExamPlaceNo NVARCHAR(7) NOT NULL, ExamNo NVARCHAR(9) NOT NULL, ExamDate NVARCHAR(10), APNo NVARCHAR(3),
  ScorePubDate DATETIME);
CREATE TABLE Apply (ExamPlaceNo NVARCHAR(7) NOT NULL, ExamNo NVARCHAR(9) NOT NULL, PersonalID NVARCHAR(18) NOT NULL, APNo NVARCHAR(3),
  Score1 FLOAT, ErrRatio1 FLOAT, Score2 FLOAT, ErrRatio2 FLOAT, Score3 FLOAT, ErrRatio3 FLOAT, ISABSET INT, Grade NVARCHAR(10),
  Result NVARCHAR(10), Paydate DATETIME, IsUploadCertDB BIT DEFAULT 0, UpdateDT DATETIME, UpdateUser NVARCHAR(20), UpdateIP NVARCHAR(40));
CREATE TABLE ExamStaff (SchoolID NVARCHAR(20), CardID NVARCHAR(20), NameChi NVARCHAR(50), StartFlag INT, TypeID INT);
CREATE TABLE UploadExamMdb_Log (UserID NVARCHAR(20), UserName NVARCHAR(50), ProcessDate DATETIME, token NVARCHAR(50),
  state NVARCHAR(20), ClientIP NVARCHAR(40), ExamPlaceNo NVARCHAR(7), ExamDate NVARCHAR(10), EndProcessDateTime DATETIME);
CREATE TABLE ErrExaminee (ExamPlcNO NVARCHAR(7), ExamPlcName NVARCHAR(50), ExamNO NVARCHAR(9), ItemNO NVARCHAR(10),
  ItemName NVARCHAR(50), SubName NVARCHAR(50), ClassroomNO NVARCHAR(10), ClassroomName NVARCHAR(50), ClassName NVARCHAR(50),
  SeatNO INT, ID NVARCHAR(18), Name NVARCHAR(50), Password NVARCHAR(20), ExamDate NVARCHAR(10), DirAdd NVARCHAR(255),
  FileRouteAdd NVARCHAR(255), Model NVARCHAR(10), CourseNum INT, SkillNum INT, CourseDis NVARCHAR(50), SkillDis NVARCHAR(50),
  BgnTime NVARCHAR(10), EndTime NVARCHAR(10), CourseTime INT, SkillTime INT, IsAbset NVARCHAR(1), CardID NVARCHAR(20),
  CardPass NVARCHAR(20), PcName NVARCHAR(50), SpendTime INT, Remark1 NVARCHAR(255), Remark2 NVARCHAR(255), Remark3 NVARCHAR(255),
  Remark4 NVARCHAR(255), Remark5 NVARCHAR(255), Remark6 NVARCHAR(255), Remark7 NVARCHAR(255), Remark8 NVARCHAR(255),
  Remark9 NVARCHAR(255), AutoScore BIT, SkillAutoScore BIT, UpdateStatus NVARCHAR(10), SourceData NVARCHAR(50),
  SubjectNO NVARCHAR(10), StudentID NVARCHAR(20), CEntryName NVARCHAR(50), MemoData NVARCHAR(255));
CREATE TABLE ModifyLog (ID NVARCHAR(18) NOT NULL, Name NVARCHAR(50), SubName NVARCHAR(50), ExamNo NVARCHAR(9) NOT NULL,
  BgnTime NVARCHAR(10), EndTime NVARCHAR(10), CourseTime NVARCHAR(10), SkillTime NVARCHAR(10), ExamPlaceNo NVARCHAR(7) NOT NULL,
  ClassRoomName NVARCHAR(50), ExamPaperNo NVARCHAR(10), ISABSET NVARCHAR(1), N_ID NVARCHAR(18), N_Name NVARCHAR(50),
  N_SubName NVARCHAR(50), N_ExamNo NVARCHAR(9), N_BgnTime NVARCHAR(10), N_EndTIme NVARCHAR(10), N_CourseTime NVARCHAR(10),
  N_SkillTime NVARCHAR(10), N_ClassRoomName NVARCHAR(50), N_ExamPaperNo NVARCHAR(10), N_ISABSET NVARCHAR(1), ModifyTime DATETIME,
  UpdateStatus NVARCHAR(10));
CREATE TABLE KeyinApplyTemp (Name NVARCHAR(50), Score1 FLOAT, ErrRatio1 FLOAT, Score2 FLOAT, ErrRatio2 FLOAT, Score3 FLOAT,
  ErrRatio3 FLOAT, result NVARCHAR(10), Grade NVARCHAR(10), ExamName NVARCHAR(10), dt_ExamDate NVARCHAR(10), PersonID NVARCHAR(18),
  ExamPlaceNo NVARCHAR(7), IsAbset BIT, paydate DATETIME, IsApply BIT, hasScore3 BIT, insertUser NVARCHAR(20), insertDate DATETIME,
  UpdateIP NVARCHAR(40), APNo NVARCHAR(3));
CREATE TABLE KeyinApply AS SELECT * FROM KeyinApplyTemp;
ALTER TABLE KeyinApply ADD paystatus NVARCHAR(1) AS (CASE WHEN paydate IS NULL THEN '0' ELSE '1' END);
-- The stored procedures the parts call, as the stand-in runs them: SQLite statements over the procedure's @parameters;
-- a table-valued parameter is the table [@name]; an output parameter takes the column of its name ([@ExamNo]) in the
-- last row set. A caller's own procedure (CalreNia's UploadScoreTable) is added here by whoever names it.
CREATE TABLE StoredProcedures (Name NVARCHAR(128) PRIMARY KEY, Definition TEXT);
INSERT INTO StoredProcedures VALUES
-- 018 上傳: a typing session of the place, day and subject (ENG EN, CHN CH, JPN JP, NUM NB), numbered on from the last
('spInsertExamMT_KeyInUpload', '
WITH s(prefix) AS (SELECT @ExamPlaceNo || CASE @SubjectNo WHEN ''ENG'' THEN ''EN'' WHEN ''CHN'' THEN ''CH'' WHEN ''JPN'' THEN ''JP'' ELSE ''NB'' END)
INSERT INTO ExamMT (ExamPlaceNo, ExamNo, ExamDate, APNo)
  SELECT @ExamPlaceNo, prefix || substr(''00'' || (SELECT coalesce(max(CAST(substr(ExamNo, -3) AS INTEGER)), 0) + 1 FROM ExamMT WHERE ExamNo LIKE prefix || ''%''), -3), @ExamDate, @APNo FROM s;
SELECT ExamNo AS [@ExamNo] FROM ExamMT WHERE rowid = last_insert_rowid();'),
-- 018 上傳 to a new session: the uploaded rows' examinees and scores
('spInsertPersonalDataByDT_KeyInUpload', '
INSERT INTO Apply (ExamPlaceNo, ExamNo, PersonalID, APNo, Score1, ErrRatio1, Score2, ErrRatio2, Score3, ErrRatio3, ISABSET, Grade, Result,
    Paydate, UpdateDT, UpdateUser, UpdateIP)
  SELECT @ExamPlaceNo, @ExamNo, PersonID, APNo, Score1, ErrRatio1, Score2, ErrRatio2, Score3, ErrRatio3, IsAbset, Grade, result, paydate,
    getdate(), @UserID, @UserIP FROM [@dt] WHERE PersonID IS NOT NULL;
SELECT changes() AS [@Rows];'),
-- 018 上傳 to an existing session: one who had not applied, with the scores, kept in KeyinApply
('spInsertErrExamineeAndScore_KeyInUpload', '
INSERT INTO KeyinApply (Name, PersonID, ExamPlaceNo, dt_ExamDate, APNo, Score1, ErrRatio1, Score2, ErrRatio2, IsApply, insertUser, insertDate)
  VALUES (@NameChi, @PersonalID, @ExamPlaceNo, @ExamDate, @Apno, nullif(@Score1, ''''), nullif(@Err1, ''''), nullif(@Score2, ''''),
    nullif(@Err2, ''''), 0, @UserID, getdate());'),
-- 018 NoUpdateRoster: the user's keyed-in rows that are not in Apply, then cleared
('sp_ExportKeyinApplyNotYetUpdate', 'SELECT * FROM KeyinApply WHERE insertUser = @userid;'),
('sp_DeleteApplyTempByUserID', 'DELETE FROM KeyinApply WHERE insertUser = @userid;');
