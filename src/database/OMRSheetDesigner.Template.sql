-- Seed of the working database (database/OMRSheetDesigner.Template.db, and the empty Backup/OMRSheetDesigner.db).
-- The build turns this file into both .db files with the sqlite3 command-line shell.
-- Tables and columns are the ones the repositories' SQL uses. Statements that the program itself
-- runs with CREATE ... IF NOT EXISTS are copied here character for character, so that the empty
-- Backup seed has exactly the schema of a live database (the Reset check compares the two).

CREATE TABLE DatabaseSchema (
    Schema_ID INTEGER PRIMARY KEY,
    Schema_Version INTEGER NOT NULL,
    Database_Type TEXT NOT NULL,
    Updated_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP
);
INSERT INTO DatabaseSchema (Schema_ID, Schema_Version, Database_Type) VALUES (1, 1, 'Factory');

CREATE TABLE Subjects (
    Subject_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    Subject_UID TEXT NOT NULL UNIQUE,
    Subject_Code TEXT,
    Subject_Name TEXT NOT NULL,
    Subject_Description TEXT,
    Is_Active INTEGER NOT NULL DEFAULT 1,
    Created_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Updated_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE Students (
    Student_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    Student_UID TEXT NOT NULL UNIQUE,
    Student_Number TEXT,
    Student_Name TEXT NOT NULL,
    Seat_Number TEXT,
    Grade_Name TEXT,
    Class_Name TEXT,
    School_Name TEXT,
    Is_Active INTEGER NOT NULL DEFAULT 1,
    Created_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Updated_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE Exams (
    Exam_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    Exam_UID TEXT NOT NULL UNIQUE,
    Subject_ID INTEGER NOT NULL REFERENCES Subjects(Subject_ID),
    Exam_Title TEXT NOT NULL,
    Exam_Code TEXT,
    Exam_Type TEXT,
    Grade_Name TEXT,
    Academic_Year TEXT,
    Term_Name TEXT,
    Exam_Date TEXT,
    Maximum_Score REAL NOT NULL DEFAULT 0,
    Exam_Status TEXT NOT NULL DEFAULT 'Draft',
    Is_Active INTEGER NOT NULL DEFAULT 1,
    Created_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Updated_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE AnswerSheetTemplates (
    Template_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    Template_UID TEXT NOT NULL UNIQUE,
    Template_Name TEXT NOT NULL,
    Page_Profile TEXT NOT NULL DEFAULT 'A4_Full',
    Logical_Width_Mm REAL NOT NULL DEFAULT 210,
    Logical_Height_Mm REAL NOT NULL DEFAULT 297,
    Layout_Definition_JSON TEXT NOT NULL DEFAULT '{}',
    Template_Status TEXT NOT NULL DEFAULT 'Draft',
    Is_Locked INTEGER NOT NULL DEFAULT 0,
    Is_Active INTEGER NOT NULL DEFAULT 1,
    Created_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Updated_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE ExamSheetVersions (
    Exam_Sheet_Version_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    Exam_Sheet_Version_UID TEXT NOT NULL UNIQUE,
    Exam_ID INTEGER NOT NULL REFERENCES Exams(Exam_ID),
    Source_Template_ID INTEGER REFERENCES AnswerSheetTemplates(Template_ID),
    Version_Number INTEGER NOT NULL DEFAULT 1,
    Version_Name TEXT,
    Page_Profile_Snapshot TEXT NOT NULL DEFAULT 'A4_Full',
    Logical_Width_Mm_Snapshot REAL NOT NULL DEFAULT 210,
    Logical_Height_Mm_Snapshot REAL NOT NULL DEFAULT 297,
    Layout_Definition_Snapshot_JSON TEXT NOT NULL DEFAULT '{}',
    Version_Status TEXT NOT NULL DEFAULT 'Draft',
    Is_Current INTEGER NOT NULL DEFAULT 1,
    Is_Locked INTEGER NOT NULL DEFAULT 0,
    Created_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Updated_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Locked_At TEXT
);

CREATE TABLE ExamQuestionBlocks (
    Question_Block_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    Question_Block_UID TEXT NOT NULL UNIQUE,
    Exam_Sheet_Version_ID INTEGER NOT NULL REFERENCES ExamSheetVersions(Exam_Sheet_Version_ID),
    Block_Order INTEGER NOT NULL,
    Block_Title TEXT,
    Question_Type TEXT NOT NULL,
    Start_Question_Number INTEGER NOT NULL,
    Question_Count INTEGER NOT NULL,
    Option_Count INTEGER NOT NULL,
    Items_Per_Column INTEGER NOT NULL,
    Position_X_Mm REAL NOT NULL DEFAULT 0,
    Position_Y_Mm REAL NOT NULL DEFAULT 0,
    Width_Mm REAL NOT NULL DEFAULT 0,
    Height_Mm REAL NOT NULL DEFAULT 0,
    Block_Definition_JSON TEXT NOT NULL DEFAULT '{}',
    Created_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Updated_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE ExamQuestions (
    Question_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    Exam_Sheet_Version_ID INTEGER NOT NULL REFERENCES ExamSheetVersions(Exam_Sheet_Version_ID),
    Question_Number INTEGER NOT NULL,
    Question_Text TEXT,
    Score_Value REAL NOT NULL DEFAULT 1,
    Is_Active INTEGER NOT NULL DEFAULT 1
);

CREATE TABLE StudentExamSheets (
    Student_Exam_Sheet_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    Exam_ID INTEGER NOT NULL REFERENCES Exams(Exam_ID),
    Student_ID INTEGER NOT NULL REFERENCES Students(Student_ID),
    Is_Current_Copy INTEGER NOT NULL DEFAULT 1
);

CREATE TABLE StudentExamResults (
    Result_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    Student_Exam_Sheet_ID INTEGER NOT NULL REFERENCES StudentExamSheets(Student_Exam_Sheet_ID),
    Obtained_Score REAL NOT NULL DEFAULT 0,
    Maximum_Score REAL NOT NULL DEFAULT 0,
    Score_Percentage REAL,
    Result_Status TEXT NOT NULL DEFAULT 'Graded',
    Correct_Count INTEGER NOT NULL DEFAULT 0,
    Incorrect_Count INTEGER NOT NULL DEFAULT 0,
    Blank_Count INTEGER NOT NULL DEFAULT 0,
    Multiple_Mark_Count INTEGER NOT NULL DEFAULT 0,
    Review_Count INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE StudentQuestionResults (
    Question_Result_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    Student_Exam_Sheet_ID INTEGER NOT NULL REFERENCES StudentExamSheets(Student_Exam_Sheet_ID),
    Exam_Sheet_Version_ID INTEGER NOT NULL REFERENCES ExamSheetVersions(Exam_Sheet_Version_ID),
    Question_ID INTEGER NOT NULL REFERENCES ExamQuestions(Question_ID),
    Answer_Status TEXT NOT NULL,
    Is_Manually_Reviewed INTEGER NOT NULL DEFAULT 0,
    Detection_Confidence REAL
);

CREATE TABLE ResultImages (
    Result_Image_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    Student_Exam_Sheet_ID INTEGER REFERENCES StudentExamSheets(Student_Exam_Sheet_ID),
    Image_Path TEXT,
    Created_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP
);

-- As OMRMobileGradingResultRepository.EnsureInboxTable creates it.
CREATE TABLE IF NOT EXISTS MobileGradingResultInbox (Mobile_Result_ID INTEGER PRIMARY KEY AUTOINCREMENT, Result_UID TEXT NOT NULL UNIQUE, Package_ID TEXT NOT NULL DEFAULT '', Student_ID_Text TEXT NOT NULL DEFAULT '', Student_Name_Text TEXT NOT NULL DEFAULT '', QR_Payload TEXT NOT NULL DEFAULT '', Total_Questions INTEGER NOT NULL DEFAULT 0, Correct_Count INTEGER NOT NULL DEFAULT 0, Incorrect_Count INTEGER NOT NULL DEFAULT 0, Blank_Count INTEGER NOT NULL DEFAULT 0, Multiple_Mark_Count INTEGER NOT NULL DEFAULT 0, Review_Count INTEGER NOT NULL DEFAULT 0, Maximum_Score REAL NOT NULL DEFAULT 0, Obtained_Score REAL NOT NULL DEFAULT 0, Score_Percentage REAL, Answers_JSON TEXT NOT NULL DEFAULT '[]', Raw_Result_JSON TEXT NOT NULL DEFAULT '{}', Correction_Device_ID TEXT, Correction_App_Version TEXT, Correction_Algorithm_Version TEXT, Result_Status TEXT NOT NULL DEFAULT 'Received', Received_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, Updated_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP);CREATE INDEX IF NOT EXISTS IX_MobileGradingResultInbox_Package ON MobileGradingResultInbox(Package_ID);CREATE INDEX IF NOT EXISTS IX_MobileGradingResultInbox_Student ON MobileGradingResultInbox(Student_ID_Text);
