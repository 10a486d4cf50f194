-- TQCscore.mdb beside VALVILIX.exe: the scores of N runs (STD_Score) and of CCU1 runs (STD_SCORE_Temp).
CREATE TABLE STD_Score (AP TEXT(50), FileNum TEXT(50), ID TEXT(50), StuName TEXT(50), SourceScore DOUBLE, FinalScore DOUBLE, Topic TEXT(50), TestDay TEXT(50));
CREATE TABLE STD_SCORE_Temp (AP TEXT(50), FileNum TEXT(50), ID TEXT(50), StuName TEXT(50), SourceScore DOUBLE, FinalScore DOUBLE, Topic TEXT(50), TestDay TEXT(50));
