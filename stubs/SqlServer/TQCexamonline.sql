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
