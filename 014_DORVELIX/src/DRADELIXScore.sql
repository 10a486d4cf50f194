-- DRADELIXScore.mdb beside the program that scores LibreOffice answers in N mode: one row per scored question.
CREATE TABLE STD_Score (
  AP TEXT(50),
  FileNum TEXT(10),
  ID TEXT(20),
  StuName TEXT(50),
  SourceScore DOUBLE,
  FinalScore DOUBLE,
  Topic TEXT(255),
  TestDay DATETIME
);
