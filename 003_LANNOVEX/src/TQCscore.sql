-- TQCscore.mdb beside LANNOVEX.exe: one row per scored training question (N mode).
CREATE TABLE STD_Score (
  AP TEXT(50),
  FileNum TEXT(50),
  ID TEXT(20),
  StuName TEXT(50),
  SourceScore DOUBLE,
  FinalScore DOUBLE,
  Topic TEXT(50),
  TestDay DATETIME
);
