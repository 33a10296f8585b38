-- The database of the provisioning server (SQLite): only the columns that the code reads or writes.
CREATE TABLE Schemes (
    GUID TEXT PRIMARY KEY,
    ID TEXT NOT NULL UNIQUE,
    disablePoll INTEGER NOT NULL DEFAULT 0,
    ACSActive INTEGER NOT NULL DEFAULT 0,
    ACSServer TEXT NOT NULL DEFAULT '',
    forceDisplayName INTEGER NOT NULL DEFAULT 0,
    forceUsername INTEGER NOT NULL DEFAULT 0,
    forceAuthUsername INTEGER NOT NULL DEFAULT 0,
    forcePassword INTEGER NOT NULL DEFAULT 0,
    validUntil TEXT,
    pollTimer INTEGER NOT NULL DEFAULT 0,
    maxLicences INTEGER NOT NULL DEFAULT 0,
    isBrand INTEGER NOT NULL DEFAULT 0
);

-- Rows without a scheme are the base parameters; rows with a group override the scheme's.
CREATE TABLE Params (
    SchemeGUID TEXT,
    GroupGUID TEXT NOT NULL DEFAULT '',
    Name TEXT NOT NULL,
    Value TEXT NOT NULL DEFAULT ''
);

CREATE TABLE SkipList (
    SchemeGUID TEXT NOT NULL,
    Name TEXT NOT NULL,
    Value INTEGER NOT NULL
);

CREATE TABLE Accounts (
    GUID TEXT PRIMARY KEY,
    SchemeGUID TEXT NOT NULL,
    GroupGUID TEXT NOT NULL DEFAULT '',
    displayName TEXT NOT NULL DEFAULT '',
    username TEXT NOT NULL DEFAULT '',
    authUsername TEXT NOT NULL DEFAULT '',
    password TEXT NOT NULL DEFAULT '',
    intUsername TEXT NOT NULL DEFAULT '',
    intPassword TEXT NOT NULL DEFAULT '',
    winUser TEXT NOT NULL DEFAULT '',
    workgroup TEXT NOT NULL DEFAULT '',
    domain TEXT NOT NULL DEFAULT '',
    comName TEXT NOT NULL DEFAULT '',
    pcIP TEXT NOT NULL DEFAULT ''
);

CREATE TABLE AccountCredentials (
    AccountGUID TEXT NOT NULL,
    CredentialsIndex INTEGER NOT NULL,
    DisplayName TEXT NOT NULL DEFAULT '',
    Username TEXT NOT NULL DEFAULT '',
    AuthUsername TEXT NOT NULL DEFAULT '',
    Password TEXT NOT NULL DEFAULT ''
);

CREATE TABLE ak_credentials (
    ticketID TEXT PRIMARY KEY,
    username TEXT NOT NULL DEFAULT '',
    password TEXT NOT NULL DEFAULT '',
    displayName TEXT NOT NULL DEFAULT ''
);

CREATE TABLE Logs (
    time TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,
    schemeGUID TEXT, accountGUID TEXT, lic TEXT, lcid TEXT,
    winUser TEXT, workgroup TEXT, domain TEXT, comName TEXT,
    displayName TEXT, username TEXT, authUsername TEXT, password TEXT,
    intUsername TEXT, intPassword TEXT, errorType INTEGER, response TEXT
);

CREATE TABLE Polls (
    time INTEGER NOT NULL DEFAULT (strftime('%s', 'now')),
    lic TEXT NOT NULL,
    lcid INTEGER,
    schemeGUID TEXT NOT NULL,
    activationID TEXT,
    isDemo INTEGER
);
