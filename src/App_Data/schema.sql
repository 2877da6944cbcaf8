CREATE TABLE PasswordLists (PasswordListID INTEGER PRIMARY KEY, PasswordList TEXT, Description TEXT, TreePath TEXT, Folder BIT, ImageFileName TEXT);
CREATE TABLE SiteLocations (SiteID INTEGER PRIMARY KEY, SiteLocation TEXT);
CREATE TABLE GridSettings (GridName TEXT, ScreenResolution TEXT, PageSize TEXT, PRIMARY KEY (GridName, ScreenResolution));
CREATE TABLE Auditing (AuditDate DATETIME, UserID TEXT, PasswordListID INTEGER, PasswordID INTEGER, ActivityType TEXT, Description TEXT, AuditArea TEXT, Platform TEXT, Instance TEXT, SiteID INTEGER);
CREATE TABLE AuditingArchive (AuditDate DATETIME, UserID TEXT, PasswordListID INTEGER, PasswordID INTEGER, ActivityType TEXT, Description TEXT, AuditArea TEXT, Platform TEXT, Instance TEXT, SiteID INTEGER);
