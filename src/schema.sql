-- The tables the service reads and writes, with only the columns it uses.
-- Plain T-SQL that SQLite also takes.
CREATE TABLE s_UserOption (
    MandantID NVARCHAR(50) NOT NULL,
    ID NVARCHAR(50) NOT NULL,
    UserID NVARCHAR(50) NOT NULL,
    numericValue INT NOT NULL DEFAULT 0,
    PRIMARY KEY (MandantID, ID, UserID)
);

CREATE TABLE s_Devices (
    ID NVARCHAR(50) NOT NULL PRIMARY KEY,
    Name NVARCHAR(100) NOT NULL,
    Version NVARCHAR(50) NOT NULL,
    Locked BIT NOT NULL,
    LstUser NVARCHAR(50) NOT NULL,
    LstSync DATETIME NOT NULL,
    Note NVARCHAR(255) NOT NULL
);

CREATE TABLE s_Mandant (
    MandantNam NVARCHAR(100) NOT NULL
);
