-- Seed of the question bank (database/QuestionBank.db, and the empty Backup/QuestionBank.db).
-- The build turns this file into both .db files with the sqlite3 command-line shell.
-- It is at schema version 3, the version QuestionBankRepository upgrades to, with the three
-- QuestionParts columns and the view of that upgrade. Statements that the program itself runs with
-- CREATE ... IF NOT EXISTS or CREATE VIEW are copied here character for character, so that the
-- empty Backup seed has exactly the schema of a live database (the Reset check compares the two).

CREATE TABLE DatabaseSchema (
    Schema_ID INTEGER PRIMARY KEY,
    Schema_Version INTEGER NOT NULL,
    Database_Type TEXT NOT NULL,
    Updated_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP
);
INSERT INTO DatabaseSchema (Schema_ID, Schema_Version, Database_Type) VALUES (1, 3, 'QuestionBank');
PRAGMA user_version = 3;

CREATE TABLE QuestionTypes (
    Question_Type_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    Question_Type_Code TEXT NOT NULL UNIQUE,
    Question_Type_Name_Ar TEXT NOT NULL,
    Supports_Options INTEGER NOT NULL DEFAULT 0,
    Supports_Multiple_Correct INTEGER NOT NULL DEFAULT 0,
    Supports_Text_Answer INTEGER NOT NULL DEFAULT 0,
    Is_Active INTEGER NOT NULL DEFAULT 1,
    Sort_Order INTEGER NOT NULL DEFAULT 0
);
INSERT INTO QuestionTypes (Question_Type_Code, Question_Type_Name_Ar, Supports_Options, Supports_Multiple_Correct, Supports_Text_Answer, Sort_Order) VALUES
    ('TrueFalse', 'صح أو خطأ', 1, 0, 0, 1),
    ('MultipleChoice', 'اختيار من متعدد', 1, 0, 0, 2),
    ('Matching', 'توصيل', 1, 0, 0, 3),
    ('WordBank', 'بنك الكلمات', 1, 0, 0, 4),
    ('Essay', 'مقالي', 0, 0, 1, 5);

CREATE TABLE DifficultyLevels (
    Difficulty_Level INTEGER PRIMARY KEY,
    Difficulty_Name_Ar TEXT NOT NULL,
    Is_Active INTEGER NOT NULL DEFAULT 1,
    Sort_Order INTEGER NOT NULL DEFAULT 0
);
INSERT INTO DifficultyLevels (Difficulty_Level, Difficulty_Name_Ar, Sort_Order) VALUES
    (1, 'سهل جدا', 1), (2, 'سهل', 2), (3, 'متوسط', 3), (4, 'صعب', 4), (5, 'صعب جدا', 5);

CREATE TABLE Questions (
    Question_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    Question_UID TEXT NOT NULL UNIQUE,
    Bank_Question_Number INTEGER NOT NULL,
    Subject_UID TEXT NOT NULL,
    Question_Type_Code TEXT NOT NULL REFERENCES QuestionTypes(Question_Type_Code),
    Question_Text TEXT NOT NULL DEFAULT '',
    Difficulty_Level INTEGER NOT NULL DEFAULT 3 REFERENCES DifficultyLevels(Difficulty_Level),
    Default_Score REAL NOT NULL DEFAULT 1,
    Question_Date TEXT,
    Valid_From TEXT,
    Valid_Until TEXT,
    Usage_Policy TEXT,
    Question_Status TEXT NOT NULL DEFAULT 'Active',
    Revision_Number INTEGER NOT NULL DEFAULT 1,
    Notes TEXT,
    Is_Active INTEGER NOT NULL DEFAULT 1,
    Created_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Updated_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE QuestionOptions (
    Question_Option_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    Question_Option_UID TEXT NOT NULL UNIQUE,
    Question_ID INTEGER NOT NULL REFERENCES Questions(Question_ID) ON DELETE CASCADE,
    Option_Number INTEGER NOT NULL,
    Option_Code TEXT,
    Option_Text TEXT,
    Sort_Order INTEGER NOT NULL DEFAULT 0,
    Is_Active INTEGER NOT NULL DEFAULT 1,
    Created_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Updated_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE QuestionParts (
    Question_Part_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    Question_Part_UID TEXT NOT NULL UNIQUE,
    Question_ID INTEGER NOT NULL REFERENCES Questions(Question_ID) ON DELETE CASCADE,
    Part_Number INTEGER NOT NULL,
    Part_Text TEXT,
    Score_Value REAL,
    Correct_Text TEXT,
    Is_Active INTEGER NOT NULL DEFAULT 1,
    Created_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Updated_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Part_Choice_Options_JSON TEXT,
    Correct_Answer_Code TEXT,
    Correct_Answer_Text TEXT
);

CREATE TABLE QuestionPartCorrectOptions (
    Question_Part_ID INTEGER NOT NULL REFERENCES QuestionParts(Question_Part_ID) ON DELETE CASCADE,
    Question_Option_ID INTEGER NOT NULL REFERENCES QuestionOptions(Question_Option_ID) ON DELETE CASCADE,
    PRIMARY KEY (Question_Part_ID, Question_Option_ID)
);

CREATE TABLE AcademicPeriods (
    Academic_Period_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    Academic_Period_UID TEXT NOT NULL UNIQUE,
    Academic_Year TEXT NOT NULL,
    Term_Name TEXT,
    Period_Name TEXT,
    Starts_On TEXT,
    Ends_On TEXT,
    Is_Active INTEGER NOT NULL DEFAULT 1
);

CREATE TABLE QuestionAllowedPeriods (
    Question_ID INTEGER NOT NULL REFERENCES Questions(Question_ID) ON DELETE CASCADE,
    Academic_Period_ID INTEGER NOT NULL REFERENCES AcademicPeriods(Academic_Period_ID),
    PRIMARY KEY (Question_ID, Academic_Period_ID)
);

CREATE TABLE QuestionUsageHistory (
    Usage_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    Question_ID INTEGER NOT NULL REFERENCES Questions(Question_ID),
    Exam_UID TEXT,
    Used_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE QuestionUsageSummary (
    Question_ID INTEGER PRIMARY KEY REFERENCES Questions(Question_ID) ON DELETE CASCADE,
    Usage_Count INTEGER NOT NULL DEFAULT 0,
    Last_Used_At TEXT
);

CREATE TABLE QuestionBankSettings (
    Setting_Key TEXT PRIMARY KEY,
    Setting_Value TEXT
);

CREATE VIEW QuestionAnswerDetailsView AS SELECT q.Question_ID, q.Question_UID, q.Bank_Question_Number, q.Question_Type_Code, q.Question_Text, p.Question_Part_ID, p.Part_Number, p.Part_Text, o.Question_Option_ID, o.Option_Number, o.Option_Code, o.Option_Text, CASE WHEN c.Question_Option_ID IS NULL THEN 0 ELSE 1 END AS Is_Correct, COALESCE(NULLIF(p.Correct_Answer_Code,''), NULLIF(p.Correct_Text,''), '') AS Correct_Answer_Code, COALESCE(NULLIF(p.Correct_Answer_Text,''), NULLIF(p.Correct_Text,''), '') AS Correct_Answer_Text FROM Questions q LEFT JOIN QuestionParts p ON p.Question_ID=q.Question_ID AND p.Is_Active=1 LEFT JOIN QuestionOptions o ON o.Question_ID=q.Question_ID AND o.Is_Active=1 LEFT JOIN QuestionPartCorrectOptions c ON c.Question_Part_ID=p.Question_Part_ID AND c.Question_Option_ID=o.Question_Option_ID WHERE q.Is_Active=1;

-- As OMRReusableQuestionItemStore creates them.
CREATE TABLE IF NOT EXISTS ReusableQuestionItems (Item_ID INTEGER PRIMARY KEY AUTOINCREMENT,Item_UID TEXT NOT NULL UNIQUE,Subject_UID TEXT NOT NULL,Question_Type_Code TEXT NOT NULL CHECK (Question_Type_Code IN ('TrueFalse','MultipleChoice','Matching','WordBank')),Item_Text TEXT NOT NULL CHECK (length(trim(Item_Text)) > 0),Correct_Answer_Code TEXT,Correct_Answer_Text TEXT,Difficulty_Level INTEGER NOT NULL DEFAULT 3 CHECK (Difficulty_Level BETWEEN 1 AND 5),Grade_Label TEXT,Lesson_Label TEXT,Item_Definition_JSON TEXT NOT NULL DEFAULT '{}',Source_Question_UID TEXT,Source_Question_Part_UID TEXT,Is_Active INTEGER NOT NULL DEFAULT 1 CHECK (Is_Active IN (0,1)),Created_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,Updated_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,FOREIGN KEY (Question_Type_Code) REFERENCES QuestionTypes(Question_Type_Code) ON UPDATE CASCADE ON DELETE RESTRICT,FOREIGN KEY (Difficulty_Level) REFERENCES DifficultyLevels(Difficulty_Level) ON UPDATE CASCADE ON DELETE RESTRICT);
CREATE TABLE IF NOT EXISTS ReusableQuestionItemOptions (Item_Option_ID INTEGER PRIMARY KEY AUTOINCREMENT,Item_ID INTEGER NOT NULL,Option_Number INTEGER NOT NULL CHECK (Option_Number >= 1),Option_Code TEXT,Option_Text TEXT NOT NULL,Is_Correct INTEGER NOT NULL DEFAULT 0 CHECK (Is_Correct IN (0,1)),Option_JSON TEXT NOT NULL DEFAULT '{}',FOREIGN KEY (Item_ID) REFERENCES ReusableQuestionItems(Item_ID) ON UPDATE CASCADE ON DELETE CASCADE,UNIQUE (Item_ID, Option_Number));
CREATE INDEX IF NOT EXISTS IX_ReusableQuestionItems_Lookup ON ReusableQuestionItems(Subject_UID,Question_Type_Code,Is_Active,Difficulty_Level);
CREATE INDEX IF NOT EXISTS IX_ReusableQuestionItems_Source ON ReusableQuestionItems(Source_Question_UID,Source_Question_Part_UID);

-- As OMREssayItemStore creates it.
CREATE TABLE IF NOT EXISTS EssayReusableItems (Essay_ID INTEGER PRIMARY KEY AUTOINCREMENT,Subject_UID TEXT NOT NULL,Essay_Text TEXT NOT NULL CHECK(length(trim(Essay_Text))>0),Model_Answer TEXT NOT NULL DEFAULT '',Max_Score INTEGER NOT NULL CHECK(Max_Score BETWEEN 1 AND 1000),Content_Hash TEXT NOT NULL,Created_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,UNIQUE(Subject_UID,Content_Hash));CREATE INDEX IF NOT EXISTS IX_EssayReusableItems_Subject ON EssayReusableItems(Subject_UID);
