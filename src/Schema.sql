-- The SQLite database that the provider and its controllers read and write.
CREATE TABLE Users (
    UserId INTEGER PRIMARY KEY AUTOINCREMENT,
    UserGuid TEXT NOT NULL UNIQUE,
    Username TEXT NOT NULL UNIQUE COLLATE NOCASE,
    WinNTUser INTEGER NOT NULL DEFAULT 0,
    IsDisabled INTEGER NOT NULL DEFAULT 0,
    BusinessUnitGuid TEXT,
    AddressId INTEGER NOT NULL DEFAULT 0
);

-- WindowsGroup = 1 maps a group to the Windows group of the same name.
CREATE TABLE Groups (
    GroupId TEXT PRIMARY KEY,
    Name TEXT NOT NULL,
    BusinessUnitGuid TEXT NOT NULL,
    WindowsGroup INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE UserGroups (
    UserId INTEGER NOT NULL,
    GroupId TEXT NOT NULL,
    IsDefault INTEGER NOT NULL DEFAULT 0,
    PRIMARY KEY (UserId, GroupId)
);

CREATE TABLE Addresses (
    AddressId INTEGER PRIMARY KEY AUTOINCREMENT,
    FirstName TEXT,
    LastName TEXT,
    FullName TEXT,
    EmailAddress TEXT
);

CREATE TABLE ConnectorSettingsTypes (
    ConnectorSettingsTypeId TEXT PRIMARY KEY,
    Description TEXT,
    Category TEXT
);

CREATE TABLE ConnectorSettingsElementTypes (
    ConnectorSettingsElementTypeId TEXT PRIMARY KEY,
    ConnectorSettingsTypeId TEXT NOT NULL,
    Description TEXT,
    ObfuscateDisplay INTEGER NOT NULL,
    SortOrder INTEGER NOT NULL,
    ElementValue TEXT,
    IsRequired INTEGER NOT NULL
);
