CREATE TABLE GeometrieFasciotubiero (
    CodiceFascioTubiero INTEGER PRIMARY KEY,
    GeometryUID TEXT COLLATE NOCASE,
    Descrizione TEXT COLLATE NOCASE,
    DiamEster DOUBLE,
    DiamForo DOUBLE,
    FattoreCorrCoeff DOUBLE,
    FattoreCorrAttr DOUBLE
);
