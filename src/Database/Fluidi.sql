CREATE TABLE Tbl_NewFluidi_SFluids (
    ID INT NOT NULL PRIMARY KEY,
    GUIDFluido TEXT COLLATE NOCASE,
    Tipologia INT,
    FileName TEXT COLLATE NOCASE,
    DescriptionID INT,
    OrderID INT,
    RequiredPressure BIT NOT NULL DEFAULT 0,
    Fast BIT NOT NULL DEFAULT 0,
    Teltavel BIT NOT NULL DEFAULT 0,
    TipoStruttura INT
);
CREATE TABLE Tbl_NewFluidi_Fluids (
    ID INT NOT NULL PRIMARY KEY,
    FileName TEXT COLLATE NOCASE,
    DescriptionID INT,
    RichiediFase BIT NOT NULL DEFAULT 0,
    RichiediPressione_FL BIT NOT NULL DEFAULT 0,
    RichiediPressione_FG BIT NOT NULL DEFAULT 0
);
