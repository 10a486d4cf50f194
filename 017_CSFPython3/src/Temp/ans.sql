-- Temp\ans.mdb beside the scoring programs: the scores of one examinee's Office questions.
CREATE TABLE OAANS (
  ExamplaceNo TEXT(7),
  ExamNo TEXT(9),
  ID TEXT(255),
  ExamID INTEGER,
  Score DOUBLE,
  Status TEXT(1)
);
