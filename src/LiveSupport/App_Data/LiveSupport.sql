-- Schema of the plug-in's database, with the table and column names that EF6 maps by default.
CREATE TABLE IF NOT EXISTS "Settings" (
    "SettingID" INTEGER PRIMARY KEY AUTOINCREMENT,
    "Name" TEXT,
    "Value" TEXT,
    "CreatedUserKey" TEXT,
    "LastUpdatedUserKey" TEXT,
    "LastUpdatedDate" DATETIME NOT NULL
);
CREATE TABLE IF NOT EXISTS "Departments" (
    "DepartmentID" INTEGER PRIMARY KEY AUTOINCREMENT,
    "DepartmentName" TEXT,
    "CreatedUserKey" TEXT,
    "LastUpdatedUserKey" TEXT,
    "LastUpdatedDate" DATETIME NOT NULL
);
CREATE TABLE IF NOT EXISTS "DepartmentUsers" (
    "DepartmentUserID" INTEGER PRIMARY KEY AUTOINCREMENT,
    "DepartmentID" INTEGER NOT NULL REFERENCES "Departments" ("DepartmentID") ON DELETE CASCADE,
    "UserKey" TEXT,
    "DisplayName" TEXT,
    "ChatSessions" INTEGER NOT NULL DEFAULT 0,
    "CreatedUserKey" TEXT,
    "LastUpdatedUserKey" TEXT,
    "LastUpdatedDate" DATETIME NOT NULL
);
CREATE TABLE IF NOT EXISTS "ChatSessions" (
    "ChatSessionsID" INTEGER PRIMARY KEY AUTOINCREMENT,
    "CustomerKey" TEXT,
    "OperatorKey" TEXT,
    "DepartmentID" INTEGER NOT NULL,
    "LastMessage" DATETIME NOT NULL
);
