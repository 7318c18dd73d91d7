CREATE TABLE Tbl_Tipologie (
    IdTipologia INT NOT NULL PRIMARY KEY,
    Descrizione TEXT COLLATE NOCASE,
    IdTraduzione INT,
    Abilitato BIT NOT NULL DEFAULT 0,
    SHELL TEXT COLLATE NOCASE,
    COAX TEXT COLLATE NOCASE,
    TTnew TEXT COLLATE NOCASE
);
CREATE TABLE Tbl_SottoTipologie (
    IDSottotipologia INT NOT NULL PRIMARY KEY,
    IdTipologia INT,
    Descrizione TEXT COLLATE NOCASE,
    IdTraduzione INT,
    Abilitato BIT NOT NULL DEFAULT 0,
    OrderID INT,
    SHELL TEXT COLLATE NOCASE,
    COAX TEXT COLLATE NOCASE,
    TTnew TEXT COLLATE NOCASE,
    Tabella TEXT COLLATE NOCASE,
    IndiceEnumerato INT,
    SensibileSpessori BIT NOT NULL DEFAULT 0
);
CREATE TABLE Tbl_TubiLisci (
    IdTuboLiscio INT NOT NULL PRIMARY KEY,
    Descrizione TEXT COLLATE NOCASE,
    RapR1 DOUBLE,
    RapR2 DOUBLE,
    DiametroEst DOUBLE,
    SpessoreMat1 DOUBLE,
    SpessoreMat2 DOUBLE,
    CorrugFactor DOUBLE,
    Material1UID TEXT COLLATE NOCASE,
    Material2UID TEXT COLLATE NOCASE,
    ForoSetto DOUBLE
);
CREATE TABLE Tbl_TubiAletRad (
    IdTuboLiscio INT NOT NULL PRIMARY KEY,
    Descrizione TEXT COLLATE NOCASE,
    RapR1 DOUBLE,
    RapR2 DOUBLE,
    DEstZonaPiana DOUBLE,
    DiamEstSottoAletta DOUBLE,
    SpessoreSottoAletta DOUBLE,
    AltezzaAletta DOUBLE,
    SpessoreAletta DOUBLE,
    RapAletteMetro INT,
    MaterialUID TEXT COLLATE NOCASE,
    SupScambio_mq_m DOUBLE,
    RapR3 DOUBLE,
    SurfaceFactor DOUBLE,
    GlobalFactor DOUBLE,
    ParteLisciaEsterna DOUBLE,
    ParteLisciaInterna DOUBLE
);
CREATE TABLE Tbl_TubiGrooved (
    IdTuboLiscio INT NOT NULL PRIMARY KEY,
    TubeUID TEXT COLLATE NOCASE,
    Descrizione TEXT COLLATE NOCASE,
    RapR1 DOUBLE,
    RapR2 DOUBLE,
    DiametroEst DOUBLE,
    SpessoreMat1 DOUBLE,
    CorrugFactor DOUBLE,
    Material1UID TEXT COLLATE NOCASE,
    SpessoreUID TEXT COLLATE NOCASE,
    ForoSetto DOUBLE,
    Code TEXT COLLATE NOCASE,
    GroovesNumber INT,
    FinHeight DOUBLE,
    SpiralAngle DOUBLE,
    ApexAngle DOUBLE
);
CREATE TABLE Tbl_TubiSpeciali (
    IdTuboLiscio INT NOT NULL PRIMARY KEY,
    Descrizione TEXT COLLATE NOCASE,
    RapR1 DOUBLE,
    RapR2 DOUBLE,
    DiametroInt DOUBLE,
    DiametroEst DOUBLE,
    MaterialUID TEXT COLLATE NOCASE,
    SpessoreStrutturaPorosa DOUBLE,
    RaggioEffettivo DOUBLE,
    IdPorosity INT
);
CREATE TABLE Tbl_Spessori (
    IdSpessore INT NOT NULL PRIMARY KEY,
    SpessoreTubo DOUBLE,
    Spessore DOUBLE,
    Descrizione TEXT COLLATE NOCASE,
    Tipo TEXT COLLATE NOCASE,
    IdTipo INT,
    [Default] BIT NOT NULL DEFAULT 0
);
CREATE TABLE Tbl_TipiSpessori (
    IDSpessore INT NOT NULL PRIMARY KEY,
    Descrizione TEXT COLLATE NOCASE
);
CREATE TABLE Tbl_Materials_Comp (
    GuidTube TEXT COLLATE NOCASE,
    GuidMaterial TEXT COLLATE NOCASE,
    PRIMARY KEY (GuidTube, GuidMaterial)
);
CREATE TABLE Tbl_Applications_Comp (
    GuidTube TEXT COLLATE NOCASE,
    IdApplicazione INT,
    IdModalita INT,
    MultiCalc BIT NOT NULL DEFAULT 0,
    PRIMARY KEY (GuidTube, IdApplicazione, IdModalita)
);
CREATE TABLE Tbl_Applicazioni_Modalita_Tubo (
    GUIDTubo TEXT COLLATE NOCASE,
    IdApplicazione INT,
    IdModalita INT,
    IdIndiceCalcolo INT,
    Filename TEXT COLLATE NOCASE,
    PRIMARY KEY (GUIDTubo, IdApplicazione, IdModalita, IdIndiceCalcolo)
);
CREATE TABLE Tbl_Dati_Porosity (
    IdPorosity INT NOT NULL PRIMARY KEY,
    Descrizione TEXT COLLATE NOCASE,
    Porosity DOUBLE,
    PoreRadius DOUBLE,
    Permeability DOUBLE
);
CREATE TABLE Tbl_DisposizioneTubi (
    IdDisposizione INT NOT NULL PRIMARY KEY,
    Descrizione TEXT COLLATE NOCASE,
    IdTraduzione INT
);
CREATE TABLE Tbl_Applicazioni (
    IdApplicazione INT NOT NULL PRIMARY KEY,
    Descrizione TEXT COLLATE NOCASE,
    Abilitato BIT NOT NULL DEFAULT 0
);
CREATE TABLE Tbl_Applicazioni_Modalita (
    IdApplicazione INT,
    IdModalita INT,
    Descrizione TEXT COLLATE NOCASE,
    IdTraduzione INT,
    Abilitato BIT NOT NULL DEFAULT 0,
    Tipo BIT NOT NULL DEFAULT 0
);
CREATE TABLE Tbl_TubiParametri (
    IdTipologia INT,
    IdParametro INT,
    Descrizione TEXT COLLATE NOCASE,
    IdTraduzione INT,
    Ordine INT,
    Chiave TEXT COLLATE NOCASE,
    Measure INT,
    PRIMARY KEY (IdTipologia, IdParametro)
);
CREATE TABLE Tbl_IndiciCalcolo (
    IdApplicazione INT,
    IndiceCalcolo INT,
    Descrizione TEXT COLLATE NOCASE,
    IdTraduzione INT,
    Modalita TEXT COLLATE NOCASE,
    Picture TEXT COLLATE NOCASE,
    Abilitato BIT NOT NULL DEFAULT 0,
    Abilitato2Fase BIT NOT NULL DEFAULT 0,
    Tipo BIT NOT NULL DEFAULT 0
);
CREATE TABLE Tbl_IndiciCalcolo_Parametri (
    IdIndiceCalcolo INT,
    IdParametro INT,
    Descrizione TEXT COLLATE NOCASE,
    IdTraduzione INT,
    Ordine INT,
    Abilitato BIT NOT NULL DEFAULT 0
);
CREATE TABLE Tbl_Series (
    IdSerie INT NOT NULL PRIMARY KEY,
    IdTipoScambiatore INT,
    Serie TEXT COLLATE NOCASE,
    OrderID INT
);
CREATE TABLE Tbl_Connections (
    IdConnessione INT NOT NULL PRIMARY KEY,
    Descrizione TEXT COLLATE NOCASE,
    DiamEsterno DOUBLE,
    DiamInterno DOUBLE,
    OrderID INT,
    PressureID INT
);
CREATE TABLE Tbl_Plates (
    IdPiastra INT NOT NULL PRIMARY KEY,
    OrderID INT,
    IdTipoPiastra INT,
    Descrizione TEXT COLLATE NOCASE,
    DiamCircPiùEst DOUBLE,
    DiamForoSetto DOUBLE,
    DiamIntMantello DOUBLE,
    DiamSetti DOUBLE,
    DispoTubi INT,
    FileFinestra INT,
    NPassaggiMantello INT,
    NPassaggiTubi INT,
    NTubi INT,
    RapPassoDiamEst DOUBLE,
    TubeLanePartition DOUBLE,
    TubiFinestra INT,
    Tracciatura TEXT COLLATE NOCASE,
    ConfigurazionePiastra INT
);
CREATE TABLE Tbl_Exch_FluidFluid (
    ExchangerID INT NOT NULL PRIMARY KEY,
    Description TEXT COLLATE NOCASE,
    TubesLength DOUBLE,
    BafflesDistance DOUBLE,
    BafflesCut DOUBLE,
    FirstBaffleDistance DOUBLE,
    LastBaffleDistance DOUBLE,
    SealingStripNo INT,
    BafflesNumber INT,
    IdTipoTubo INT,
    TubeUID TEXT COLLATE NOCASE,
    FattoreGlobale DOUBLE,
    SurfaceFactor DOUBLE,
    RatioR1TubeSide DOUBLE,
    RatioR2TubeSide DOUBLE,
    RatioR1ShellSide DOUBLE,
    RatioR2ShellSide DOUBLE,
    BocchUID1 TEXT COLLATE NOCASE,
    BocchUID2 TEXT COLLATE NOCASE,
    BocchUID3 TEXT COLLATE NOCASE,
    BocchUID4 TEXT COLLATE NOCASE,
    PlateGUID TEXT COLLATE NOCASE,
    IdSerie INT,
    OrderID INT
);
CREATE TABLE Tbl_Exch_Evap_refr_int (
    ExchangerID INT NOT NULL PRIMARY KEY,
    Description TEXT COLLATE NOCASE,
    TubesLength DOUBLE,
    BafflesDistance DOUBLE,
    BafflesCut DOUBLE,
    FirstBaffleDistance DOUBLE,
    LastBaffleDistance DOUBLE,
    SealingStripNo INT,
    BafflesNumber INT,
    IdTipoTubo INT,
    TubeUID TEXT COLLATE NOCASE,
    FattoreGlobale DOUBLE,
    SurfaceFactor DOUBLE,
    RatioR1TubeSide DOUBLE,
    RatioR2TubeSide DOUBLE,
    RatioR1ShellSide DOUBLE,
    RatioR2ShellSide DOUBLE,
    BocchUID1 TEXT COLLATE NOCASE,
    BocchUID2 TEXT COLLATE NOCASE,
    BocchUID3 TEXT COLLATE NOCASE,
    BocchUID4 TEXT COLLATE NOCASE,
    PlateGUID TEXT COLLATE NOCASE,
    IdSerie INT,
    OrderID INT
);
CREATE TABLE Tbl_Exch_Cond_refr_int (
    ExchangerID INT NOT NULL PRIMARY KEY,
    Description TEXT COLLATE NOCASE,
    TubesLength DOUBLE,
    BafflesDistance DOUBLE,
    BafflesCut DOUBLE,
    FirstBaffleDistance DOUBLE,
    LastBaffleDistance DOUBLE,
    SealingStripNo INT,
    BafflesNumber INT,
    IdTipoTubo INT,
    TubeUID TEXT COLLATE NOCASE,
    FattoreGlobale DOUBLE,
    SurfaceFactor DOUBLE,
    RatioR1TubeSide DOUBLE,
    RatioR2TubeSide DOUBLE,
    RatioR1ShellSide DOUBLE,
    RatioR2ShellSide DOUBLE,
    BocchUID1 TEXT COLLATE NOCASE,
    BocchUID2 TEXT COLLATE NOCASE,
    BocchUID3 TEXT COLLATE NOCASE,
    BocchUID4 TEXT COLLATE NOCASE,
    PlateGUID TEXT COLLATE NOCASE,
    IdSerie INT,
    OrderID INT
);
CREATE TABLE Tbl_Exch_Cond_refr_est (
    ExchangerID INT NOT NULL PRIMARY KEY,
    Description TEXT COLLATE NOCASE,
    TubesLength DOUBLE,
    BafflesDistance DOUBLE,
    BafflesCut DOUBLE,
    FirstBaffleDistance DOUBLE,
    LastBaffleDistance DOUBLE,
    SealingStripNo INT,
    BafflesNumber INT,
    IdTipoTubo INT,
    TubeUID TEXT COLLATE NOCASE,
    FattoreGlobale DOUBLE,
    SurfaceFactor DOUBLE,
    RatioR1TubeSide DOUBLE,
    RatioR2TubeSide DOUBLE,
    RatioR1ShellSide DOUBLE,
    RatioR2ShellSide DOUBLE,
    BocchUID1 TEXT COLLATE NOCASE,
    BocchUID2 TEXT COLLATE NOCASE,
    BocchUID3 TEXT COLLATE NOCASE,
    BocchUID4 TEXT COLLATE NOCASE,
    PlateGUID TEXT COLLATE NOCASE,
    IdSerie INT,
    OrderID INT
);
CREATE TABLE Tbl_Exch_Evap_Flooded (
    ExchangerID INT NOT NULL PRIMARY KEY,
    Description TEXT COLLATE NOCASE,
    TubesLength DOUBLE,
    BafflesDistance DOUBLE,
    BafflesCut DOUBLE,
    FirstBaffleDistance DOUBLE,
    LastBaffleDistance DOUBLE,
    SealingStripNo INT,
    BafflesNumber INT,
    IdTipoTubo INT,
    TubeUID TEXT COLLATE NOCASE,
    FattoreGlobale DOUBLE,
    SurfaceFactor DOUBLE,
    RatioR1TubeSide DOUBLE,
    RatioR2TubeSide DOUBLE,
    RatioR1ShellSide DOUBLE,
    RatioR2ShellSide DOUBLE,
    BocchUID1 TEXT COLLATE NOCASE,
    BocchUID2 TEXT COLLATE NOCASE,
    BocchUID3 TEXT COLLATE NOCASE,
    BocchUID4 TEXT COLLATE NOCASE,
    PlateGUID TEXT COLLATE NOCASE,
    IdSerie INT,
    OrderID INT
);
CREATE TABLE Tbl_Exch_cond_steam_int (
    ExchangerID INT NOT NULL PRIMARY KEY,
    Description TEXT COLLATE NOCASE,
    TubesLength DOUBLE,
    BafflesDistance DOUBLE,
    BafflesCut DOUBLE,
    FirstBaffleDistance DOUBLE,
    LastBaffleDistance DOUBLE,
    SealingStripNo INT,
    BafflesNumber INT,
    IdTipoTubo INT,
    TubeUID TEXT COLLATE NOCASE,
    FattoreGlobale DOUBLE,
    SurfaceFactor DOUBLE,
    RatioR1TubeSide DOUBLE,
    RatioR2TubeSide DOUBLE,
    RatioR1ShellSide DOUBLE,
    RatioR2ShellSide DOUBLE,
    BocchUID1 TEXT COLLATE NOCASE,
    BocchUID2 TEXT COLLATE NOCASE,
    BocchUID3 TEXT COLLATE NOCASE,
    BocchUID4 TEXT COLLATE NOCASE,
    PlateGUID TEXT COLLATE NOCASE,
    IdSerie INT,
    OrderID INT
);
CREATE TABLE Tbl_Exch_Cond_Steam_est (
    ExchangerID INT NOT NULL PRIMARY KEY,
    Description TEXT COLLATE NOCASE,
    TubesLength DOUBLE,
    BafflesDistance DOUBLE,
    BafflesCut DOUBLE,
    FirstBaffleDistance DOUBLE,
    LastBaffleDistance DOUBLE,
    SealingStripNo INT,
    BafflesNumber INT,
    IdTipoTubo INT,
    TubeUID TEXT COLLATE NOCASE,
    FattoreGlobale DOUBLE,
    SurfaceFactor DOUBLE,
    RatioR1TubeSide DOUBLE,
    RatioR2TubeSide DOUBLE,
    RatioR1ShellSide DOUBLE,
    RatioR2ShellSide DOUBLE,
    BocchUID1 TEXT COLLATE NOCASE,
    BocchUID2 TEXT COLLATE NOCASE,
    BocchUID3 TEXT COLLATE NOCASE,
    BocchUID4 TEXT COLLATE NOCASE,
    PlateGUID TEXT COLLATE NOCASE,
    IdSerie INT,
    OrderID INT
);
CREATE TABLE Tbl_Profiles (
    IdProfilo INT
);
CREATE TABLE Tbl_ConnectionsPressure (
    IdPressione INT,
    Pressione TEXT COLLATE NOCASE,
    IdTraduzione INT,
    OrderID INT
);
CREATE TABLE Tbl_PlateTypes (
    Descrizione TEXT COLLATE NOCASE,
    IdTraduzione INT,
    IndiceEnumerato INT,
    OrderID INT
);
CREATE TABLE Tbl_TipologieScambiatori (
    Descrizione TEXT COLLATE NOCASE,
    IdTraduzione INT,
    IndiceEnumerato INT,
    OrderID INT
);
CREATE TABLE Tbl_PlateConfig (
    Descrizione TEXT COLLATE NOCASE,
    IdTraduzione INT,
    IndiceEnumerato INT,
    OrderID INT
);
CREATE TABLE Tbl_PlateModes (
    Descrizione TEXT COLLATE NOCASE,
    IndiceEnumerato INT,
    OrderID INT
);
CREATE TABLE Tbl_Tubi_Modalita (
    Descrizione TEXT COLLATE NOCASE,
    IdTraduzione INT,
    IndiceEnumerato INT,
    FF BIT NOT NULL DEFAULT 0,
    EV BIT NOT NULL DEFAULT 0,
    CI BIT NOT NULL DEFAULT 0,
    CE BIT NOT NULL DEFAULT 0,
    EA BIT NOT NULL DEFAULT 0,
    VE BIT NOT NULL DEFAULT 0
);
