CREATE TABLE Tbl_GeometriePiastra (
    IdGeometriaPiastra INT NOT NULL PRIMARY KEY,
    PlateGeometryGUID TEXT COLLATE NOCASE,
    OrderID INT,
    Codice TEXT COLLATE NOCASE,
    Descrizione TEXT COLLATE NOCASE,
    Riferimento TEXT COLLATE NOCASE,
    PlateSurface DOUBLE,
    PlateThickness DOUBLE,
    PlateLenght DOUBLE,
    PlateWidth DOUBLE,
    PlateChannel DOUBLE,
    PlateAngle DOUBLE,
    InterlDiameter DOUBLE,
    VelMinL DOUBLE,
    VelMaxL DOUBLE,
    VelMinG DOUBLE,
    VelMaxG DOUBLE,
    NPMin INT,
    NPMax INT,
    Abilitata_FF BIT NOT NULL DEFAULT 0,
    Abilitata_ES BIT NOT NULL DEFAULT 0,
    Abilitata_CN BIT NOT NULL DEFAULT 0,
    Abilitata_VP BIT NOT NULL DEFAULT 0,
    Saldobrasata BIT NOT NULL DEFAULT 0,
    AbilitataSelezione BIT NOT NULL DEFAULT 0,
    CodiceWR TEXT COLLATE NOCASE,
    Coeff_C TEXT COLLATE NOCASE,
    LivelloAttivazioneMinSel INT
);
CREATE TABLE Tbl_Fattori (
    ID INT NOT NULL PRIMARY KEY,
    GUIDGeometriaPiastra TEXT COLLATE NOCASE,
    IndiceEnumerato INT,
    Lato INT,
    Scambio_Turbolento DOUBLE,
    Scambio_Laminare DOUBLE,
    Attrito_Turbolento DOUBLE,
    Attrito_Laminare DOUBLE
);
CREATE TABLE Tbl_Connessioni_Piastre (
    ID INT NOT NULL PRIMARY KEY,
    GUIDGeometriaPiastra TEXT COLLATE NOCASE,
    IndiceEnumerato INT,
    ConnessioneUID_In_P TEXT COLLATE NOCASE,
    ConnessioneUID_Out_P TEXT COLLATE NOCASE,
    ConnessioneUID_In_S TEXT COLLATE NOCASE,
    ConnessioneUID_Out_S TEXT COLLATE NOCASE
);
CREATE TABLE Tbl_Connessioni (
    IdConnessione INT NOT NULL PRIMARY KEY,
    ConnectionUID TEXT COLLATE NOCASE,
    Descrizione TEXT COLLATE NOCASE,
    NomeConnessione TEXT COLLATE NOCASE,
    IdDescrizione INT,
    DiamEsterno DOUBLE,
    DiamInterno DOUBLE,
    OrderID INT
);
CREATE TABLE Tbl_AngoliSpina (
    Id_Angolo INT NOT NULL PRIMARY KEY,
    Tipo_Angolo TEXT COLLATE NOCASE,
    OrderID INT
);
CREATE TABLE Tbl_Tipologie (
    IndiceEnumerato INT,
    Descrizione TEXT COLLATE NOCASE,
    OrderID INT
);
CREATE TABLE Tbl_Profiles (
    IdProfilo INT NOT NULL PRIMARY KEY
);
CREATE TABLE Tbl_Telai (
    IdTelaio INTEGER PRIMARY KEY,
    GUID_Telai TEXT COLLATE NOCASE,
    Modello TEXT COLLATE NOCASE,
    IdDescrizione INT,
    LivelloAttivazione INT NOT NULL DEFAULT 0,
    Pressione TEXT COLLATE NOCASE
);
CREATE TABLE Tbl_Prezzi_Pesi_Telai (
    GUID_Telai TEXT COLLATE NOCASE
);
CREATE TABLE Tbl_Guarnizioni (
    IdGuarnizione INTEGER PRIMARY KEY,
    GUID_Guarnizione TEXT COLLATE NOCASE,
    Modello TEXT COLLATE NOCASE,
    IdDescrizione INT,
    Pressione TEXT COLLATE NOCASE
);
CREATE TABLE Tbl_Prezzi_Pesi_Temp_Guarn (
    GUID_Guarnizione TEXT COLLATE NOCASE
);
CREATE TABLE Tbl_TempMaxGuarnizioni (
    IdMateriale INT,
    Temp DOUBLE
);
CREATE TABLE Tbl_Pressioni_Categorie (
    IdCategoria INT NOT NULL PRIMARY KEY,
    Descrizione TEXT COLLATE NOCASE,
    Lettera TEXT COLLATE NOCASE NOT NULL DEFAULT '',
    IdTraduzione INT
);
CREATE TABLE Tbl_Pressioni (
    IDPressione INT NOT NULL PRIMARY KEY,
    Press_GUID TEXT COLLATE NOCASE,
    IdCategoria INT,
    Descrizione TEXT COLLATE NOCASE,
    PressioneNominale TEXT COLLATE NOCASE,
    Codice TEXT COLLATE NOCASE NOT NULL DEFAULT '',
    IDOrdine INT,
    Abilitato INT
);
CREATE TABLE Tbl_MaterialiTiranti (
    IdCategoriaPressione INT,
    Descrizione TEXT COLLATE NOCASE
);
CREATE TABLE Tbl_PP_Piastre (
    PlateId INT,
    Pressure INT,
    PlateMaterial INT,
    PlateGasket INT,
    PlateThickness DOUBLE
);
CREATE TABLE Tbl_PP_Telai (
    Codice TEXT COLLATE NOCASE,
    FrameType TEXT COLLATE NOCASE,
    FrameConnection1 TEXT COLLATE NOCASE,
    FrameConnection2 TEXT COLLATE NOCASE
);
CREATE TABLE Tbl_AssociazioneCodice_IdMateriale (
    IdMateriale INT,
    Codice TEXT COLLATE NOCASE
);
CREATE TABLE Tbl_Prezzi_Pesi_Piastre (
    PlateGeometryGUID TEXT COLLATE NOCASE,
    GUID_Materiale TEXT COLLATE NOCASE,
    Spessore DOUBLE,
    Peso DOUBLE,
    Prezzo DOUBLE
);
CREATE TABLE Tbl_Prezzi_Pesi_TelaioByPiastra (
    PlateGeometryGUID TEXT COLLATE NOCASE,
    GUID_Materiale TEXT COLLATE NOCASE,
    PN_GUID TEXT COLLATE NOCASE,
    NP_Min INT,
    NP_Max INT,
    Peso DOUBLE,
    Prezzo DOUBLE
);
CREATE TABLE Tbl_Prezzi_Pesi_GuarnByPiastra (
    PlateGeometryGUID TEXT COLLATE NOCASE,
    GUID_Materiale TEXT COLLATE NOCASE,
    Peso DOUBLE,
    Prezzo DOUBLE
);
CREATE TABLE Tbl_SpessoriGeometria (
    CodicePiastra TEXT COLLATE NOCASE,
    Spessore_mm DOUBLE,
    Spessore_Descr TEXT COLLATE NOCASE
);
