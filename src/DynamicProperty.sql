-- Tables that ConfigProperty reads and writes (MariaDB / MySQL).

CREATE TABLE ProgramProperty (
    ProgramTypeID INT NOT NULL,
    PropertyID INT NOT NULL,
    KeyTypeID INT NOT NULL DEFAULT 0,
    ProgramPropArea INT NOT NULL DEFAULT 0,
    Deleted TINYINT NOT NULL DEFAULT 0,
    PRIMARY KEY (ProgramTypeID, PropertyID)
);

CREATE TABLE ProgramPropertyValue (
    ProgramTypeID INT NOT NULL,
    PropertyID INT NOT NULL,
    KeyID INT NOT NULL,
    PropertyValue DOUBLE NOT NULL DEFAULT 0,
    PropertyTextValue TEXT,
    PRIMARY KEY (ProgramTypeID, PropertyID, KeyID)
);

CREATE TABLE PermissionItem (
    PermissionItemID INT NOT NULL PRIMARY KEY,
    Deleted TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE ProductLevel (
    ProductLevelID INT NOT NULL PRIMARY KEY,
    CalculateCostType INT NOT NULL DEFAULT 0
);

CREATE TABLE ComputerName (
    ComputerID INT NOT NULL PRIMARY KEY,
    ProductLevelID INT NOT NULL DEFAULT 0,
    PayTypeAvailable VARCHAR(255) NOT NULL DEFAULT '',
    Deleted TINYINT NOT NULL DEFAULT 0
);
