-- Configuration database of OOC (OOCConfig.sqlite): themes, object types with their sub-objects and
-- attributes, display representations and scales, and the draw functions with their settings. Read by
-- OOCConfigData.New (src/OOCConfig/OOCConfigData.vb); the value lists are in OOCConfigMeta.sql.
-- Columns are named as the properties of the configuration classes that take them; a column ending in
-- VID holds the ID of a row of another table (or of a meta list). Rows are read in SortOrder, then ID.
-- Remake the database from this file: src/Config/remake (see the README, "Configuration").

-- Themes (OOCTheme). DefThemeTypeVID: meta DefThemeType (1 point, 2 line, 3 area). OOCLayerName: layer of
-- the GIS geometries and annotations. DefaultObjectVID: the object given to islands of an area (0 none).
CREATE TABLE OOCTheme (
    ID               INTEGER PRIMARY KEY,
    Name             TEXT NOT NULL,
    Description      TEXT NOT NULL DEFAULT '',
    DefThemeTypeVID  INTEGER NOT NULL,
    OOCLayerName     TEXT NOT NULL DEFAULT '',
    DefaultObjectVID INTEGER NOT NULL DEFAULT 0,
    SortOrder        INTEGER NOT NULL DEFAULT 0
);

-- Object types of a theme (OOCObject).
CREATE TABLE OOCObject (
    ID          INTEGER PRIMARY KEY,
    ThemeVID    INTEGER NOT NULL,
    Name        TEXT NOT NULL,
    Description TEXT NOT NULL DEFAULT '',
    SortOrder   INTEGER NOT NULL DEFAULT 0
);

-- Sub-objects of an object (OOCObject.OOCSubObjects): objects of the same or of other themes.
CREATE TABLE OOCSubObject (
    ObjectVID    INTEGER NOT NULL,
    SubObjectVID INTEGER NOT NULL,
    SortOrder    INTEGER NOT NULL DEFAULT 0,
    PRIMARY KEY (ObjectVID, SubObjectVID)
);

-- Attributes (OOCObjectAttribute; every column is an item by its name). A row with ObjectVID belongs to
-- that object; a row with ThemeVID and no ObjectVID is global: every object of the theme has it.
-- AttTypeVID: meta DefAttType (1 text, 2 number, 3 value list from meta ValueList by ValListName,
-- 4 formula: ValDefault "=" JavaScript with <<Attribute>> placeholders).
CREATE TABLE OOCAttribute (
    ID          INTEGER PRIMARY KEY,
    ThemeVID    INTEGER,
    ObjectVID   INTEGER,
    Name        TEXT NOT NULL,
    Description TEXT NOT NULL DEFAULT '',
    AttTypeVID  INTEGER NOT NULL DEFAULT 1,
    ValDefault  TEXT NOT NULL DEFAULT '',
    ValListName TEXT NOT NULL DEFAULT '',
    SortOrder   INTEGER NOT NULL DEFAULT 0
);

-- Display scales (OOCDispScale: items "ID", "DispScale", "Name").
CREATE TABLE OOCDispScale (
    ID        INTEGER PRIMARY KEY,
    DispScale REAL NOT NULL,
    Name      TEXT NOT NULL DEFAULT ''
);

-- Display representations (OOCDispRep). DispScaleVID, Active and IsForExchange are the defaults of a
-- drawing's display representation list (OOCDrawingInfo): its scale, whether it is drawn, whether it
-- serves the exchange only.
CREATE TABLE OOCDispRep (
    ID            INTEGER PRIMARY KEY,
    Name          TEXT NOT NULL,
    Description   TEXT NOT NULL DEFAULT '',
    DispScaleVID  INTEGER NOT NULL,
    Active        INTEGER NOT NULL DEFAULT 1,
    IsForExchange INTEGER NOT NULL DEFAULT 0,
    SortOrder     INTEGER NOT NULL DEFAULT 0
);

-- Draw functions of an object (OOCObjectDrawFunc) for a display representation (DispReprVID).
-- DefDrawFuncVID: meta DefDrawFunc (the function's name and sub-type).
CREATE TABLE OOCObjectDrawFunc (
    ID                   INTEGER PRIMARY KEY,
    ObjectVID            INTEGER NOT NULL,
    DispReprVID          INTEGER NOT NULL,
    DefDrawFuncVID       INTEGER NOT NULL,
    GridTxt              TEXT NOT NULL DEFAULT '',
    IsErased             INTEGER NOT NULL DEFAULT 0,
    isNeighbourDepending INTEGER NOT NULL DEFAULT 0,
    SortOrder            INTEGER NOT NULL DEFAULT 0
);

-- The settings of a draw function (OOCObjectDrawFuncPropA), one row per property: Name is the property's
-- name, Value its value as text (numbers with a decimal point, switches 1/0 or True/False, line weights
-- and enums as numbers). Properties without a row keep their defaults. OOCObjIDsNeighboursNoDispRep is a
-- ';' list of OOCObjectIDs, each optionally followed by "@n".
CREATE TABLE OOCObjectDrawFuncProp (
    ObjectDrawFuncVID INTEGER NOT NULL,
    Name              TEXT NOT NULL,
    Value             TEXT NOT NULL DEFAULT '',
    PRIMARY KEY (ObjectDrawFuncVID, Name)
);

-- Defaults of a drawing's settings (OOCDrawingInfo), one row per setting; Value keeps the type it is
-- given (a number, a text; switches 1/0).
CREATE TABLE OOCDrawingInfo (
    Name  TEXT PRIMARY KEY,
    Value
);

-- ---------------------------------------------------------------------------------------------------
-- Example configuration

INSERT INTO OOCTheme (ID, Name, Description, DefThemeTypeVID, OOCLayerName, DefaultObjectVID, SortOrder) VALUES
    (100, 'Baeume', 'Bäume', 1, 'OOC_BAEUME', 0, 1),
    (200, 'Leitungen', 'Leitungen', 2, 'OOC_LEITUNGEN', 0, 2),
    (300, 'Flaechen', 'Flächennutzung', 3, 'OOC_FLAECHEN', 301, 3);

INSERT INTO OOCObject (ID, ThemeVID, Name, Description, SortOrder) VALUES
    (101, 100, 'Laubbaum', 'Laubbaum', 1),
    (102, 100, 'Nadelbaum', 'Nadelbaum', 2),
    (201, 200, 'Wasserleitung', 'Wasserleitung', 1),
    (202, 200, 'Gasleitung', 'Gasleitung', 2),
    (301, 300, 'Wiese', 'Wiese', 1),
    (302, 300, 'Wald', 'Wald', 2),
    (303, 300, 'Park', 'Park mit Waldanteil', 3),
    (203, 200, 'Zaun', 'Zaun', 3),
    (304, 300, 'Acker', 'Acker (Streifen)', 4),
    (305, 300, 'Gebuesch', 'Gebüsch', 5),
    (306, 300, 'Gebaeude', 'Gebäude', 6),
    (307, 300, 'Baugrube', 'Baugrube', 7),
    (308, 300, 'Mischflaeche', 'Wiese und Wald', 8);

INSERT INTO OOCSubObject (ObjectVID, SubObjectVID, SortOrder) VALUES
    (303, 302, 1),
    (308, 301, 1),
    (308, 302, 2);

INSERT INTO OOCAttribute (ID, ThemeVID, ObjectVID, Name, Description, AttTypeVID, ValDefault, ValListName, SortOrder) VALUES
    (1, 100, NULL, 'Nummer', 'Baumnummer', 1, '', '', 1),
    (2, 100, NULL, 'Hoehe', 'Höhe [m]', 2, '0', '', 2),
    (3, NULL, 101, 'Art', 'Baumart', 3, 'Linde', 'Laubbaumart', 3),
    (4, NULL, 102, 'Art', 'Baumart', 3, 'Fichte', 'Nadelbaumart', 3),
    (5, 200, NULL, 'Durchmesser', 'Nenndurchmesser [mm]', 2, '100', '', 1),
    (6, 200, NULL, 'Material', 'Material', 3, 'PE', 'Material', 2),
    (7, 200, NULL, 'DurchmesserM', 'Nenndurchmesser [m]', 4, '=<<Durchmesser>> / 1000', '', 3),
    (8, 300, NULL, 'Bezeichnung', 'Bezeichnung', 1, '', '', 1),
    (9, 300, NULL, 'Flaeche', 'Fläche [m²]', 4, '=<<OOCEntArea>>', '', 2),
    (10, NULL, 302, 'Bestand', 'Waldbestand', 3, 'Mischwald', 'Waldart', 3);

INSERT INTO OOCDispScale (ID, DispScale, Name) VALUES
    (1, 500, '1:500'),
    (2, 5000, '1:5000');

INSERT INTO OOCDispRep (ID, Name, Description, DispScaleVID, Active, IsForExchange, SortOrder) VALUES
    (1, 'Plan', 'Lageplan', 1, 1, 0, 1),
    (2, 'Uebersicht', 'Übersichtsplan', 2, 0, 0, 2),
    (3, 'SHP', 'Austausch mit Shapefiles', 1, 0, 1, 3),
    (4, '3D', '3D-Modell', 1, 0, 0, 4);

INSERT INTO OOCObjectDrawFunc (ID, ObjectVID, DispReprVID, DefDrawFuncVID, GridTxt, IsErased, isNeighbourDepending, SortOrder) VALUES
    (1011, 101, 1, 15, 'Symbol', 0, 0, 1),
    (1012, 101, 1, 23, 'Beschriftung', 0, 0, 2),
    (1013, 101, 2, 15, 'Symbol', 0, 0, 3),
    (1021, 102, 1, 15, 'Symbol', 0, 0, 1),
    (1022, 102, 1, 22, 'Beschriftung', 0, 0, 2),
    (1023, 102, 2, 15, 'Symbol', 0, 0, 3),
    (2011, 201, 1, 1, 'Linie', 0, 0, 1),
    (2012, 201, 1, 22, 'Beschriftung', 0, 0, 2),
    (2013, 201, 2, 1, 'Linie', 0, 0, 3),
    (2021, 202, 1, 1, 'Linie', 0, 0, 1),
    (2022, 202, 2, 1, 'Linie', 0, 0, 2),
    (3011, 301, 1, 1, 'Umriss', 0, 0, 1),
    (3012, 301, 1, 5, 'Füllung', 0, 0, 2),
    (3013, 301, 2, 5, 'Füllung', 0, 0, 3),
    (3021, 302, 1, 1, 'Umriss', 0, 0, 1),
    (3022, 302, 1, 5, 'Füllung', 0, 0, 2),
    (3023, 302, 2, 5, 'Füllung', 0, 0, 3),
    (3031, 303, 1, 1, 'Umriss', 0, 0, 1),
    (3032, 303, 1, 5, 'Füllung', 0, 0, 2),
    (3033, 303, 1, 23, 'Beschriftung', 0, 0, 3),
    (3034, 303, 2, 5, 'Füllung', 0, 0, 4),
    (1014, 101, 3, 24, 'SHP', 0, 0, 4),
    (2014, 201, 3, 24, 'SHP', 0, 0, 4),
    (3014, 301, 3, 24, 'SHP', 0, 0, 4),
    (1015, 101, 4, 16, 'Symbol 3D', 0, 0, 4),
    (2031, 203, 1, 10, 'Pfosten', 0, 0, 1),
    (2032, 203, 1, 17, 'Eckpfosten', 0, 0, 2),
    (2033, 203, 1, 13, 'Tor', 0, 0, 3),
    (2034, 203, 1, 1, 'Linie dünn', 0, 0, 4),
    (2035, 203, 1, 1, 'Linie dick', 0, 0, 5),
    (3015, 301, 1, 23, 'Beschriftung', 0, 0, 4),
    (3024, 302, 1, 23, 'Beschriftung', 0, 0, 4),
    (3041, 304, 1, 7, 'Streifen', 0, 0, 1),
    (3051, 305, 1, 8, 'Sträucher', 0, 0, 1),
    (3052, 305, 1, 2, 'Umriss gesamt', 0, 0, 2),
    (3061, 306, 1, 3, 'Mauerband', 0, 0, 1),
    (3062, 306, 4, 19, 'Baukörper', 0, 0, 2),
    (3071, 307, 4, 20, 'Gelände', 0, 0, 1),
    (3081, 308, 1, 23, 'Beschriftung', 0, 0, 1);

INSERT INTO OOCObjectDrawFuncProp (ObjectDrawFuncVID, Name, Value) VALUES
    (1011, 'BlockName', 'OOCPoint'),
    (1011, 'BlockScale', '1'),
    (1011, 'LayerName', 'DR_BAEUME_SYMBOL'),
    (1011, 'EntColor', '3'),
    (1012, 'BlockName', 'OOCAnnotation'),
    (1012, 'BlockScale', '1'),
    (1012, 'AttFill', 'TEXT:=<<Nummer>>'),
    (1012, 'LayerName', 'DR_BAEUME_BESCHRIFTUNG'),
    (1013, 'BlockName', 'OOCPoint'),
    (1013, 'BlockScale', '-2'),
    (1013, 'LayerName', 'DR_BAEUME_UEBERSICHT'),
    (1021, 'BlockName', 'OOCPoint'),
    (1021, 'BlockScale', '1'),
    (1021, 'LayerName', 'DR_BAEUME_SYMBOL'),
    (1021, 'EntColor', '94'),
    (1022, 'TextValue', 'NB'),
    (1022, 'TextHeight', '2.5'),
    (1022, 'TextStyle', 'Standard'),
    (1022, 'TextHorizontalAlignment', 'L'),
    (1022, 'TextVerticalAlignment', 'M'),
    (1022, 'LayerName', 'DR_BAEUME_BESCHRIFTUNG'),
    (1023, 'BlockName', 'OOCPoint'),
    (1023, 'BlockScale', '-2'),
    (1023, 'LayerName', 'DR_BAEUME_UEBERSICHT'),
    (2011, 'Width', '0.5'),
    (2011, 'LayerName', 'DR_WASSER'),
    (2011, 'EntColor', '5'),
    (2011, 'DrawOrderFinal', '60'),
    (2012, 'TextValue', 'W'),
    (2012, 'TextHeight', '2'),
    (2012, 'TextStyle', 'Standard'),
    (2012, 'TextHorizontalAlignment', 'M'),
    (2012, 'TextVerticalAlignment', 'U'),
    (2012, 'LayerName', 'DR_WASSER_BESCHRIFTUNG'),
    (2013, 'LayerName', 'DR_WASSER_UEBERSICHT'),
    (2013, 'EntColor', '5'),
    (2021, 'Width', '0.35'),
    (2021, 'WidthMultiplyFormula', '=<<Durchmesser>> / 100'),
    (2021, 'LayerName', 'DR_GAS'),
    (2021, 'EntColor', '2'),
    (2022, 'LayerName', 'DR_GAS_UEBERSICHT'),
    (2022, 'EntColor', '2'),
    (3011, 'LayerName', 'DR_WIESE_UMRISS'),
    (3011, 'EntColor', '3'),
    (3012, 'HatchPatternName', 'SOLID'),
    (3012, 'LayerName', 'DR_WIESE_FUELLUNG'),
    (3012, 'EntColor', '82'),
    (3012, 'DrawOrderFinal', '10'),
    (3013, 'HatchPatternName', 'SOLID'),
    (3013, 'LayerName', 'DR_WIESE_UEBERSICHT'),
    (3013, 'EntColor', '82'),
    (3021, 'LayerName', 'DR_WALD_UMRISS'),
    (3021, 'EntColor', '94'),
    (3022, 'HatchPatternName', 'ANSI31'),
    (3022, 'HatchPatternScale', '2'),
    (3022, 'HatchPatternAngle', '45'),
    (3022, 'LayerName', 'DR_WALD_FUELLUNG'),
    (3022, 'EntColor', '94'),
    (3022, 'DrawOrderFinal', '10'),
    (3023, 'HatchPatternName', 'SOLID'),
    (3023, 'LayerName', 'DR_WALD_UEBERSICHT'),
    (3023, 'EntColor', '94'),
    (3031, 'LayerName', 'DR_PARK_UMRISS'),
    (3031, 'EntColor', '3'),
    (3032, 'LayerName', 'DR_PARK_FUELLUNG'),
    (3032, 'EntColor', '3'),
    (3033, 'BlockName', 'OOCAnnotation'),
    (3033, 'BlockScale', '1'),
    (3033, 'AttFill', 'TEXT:=<<Bezeichnung>>'),
    (3033, 'LayerName', 'DR_PARK_BESCHRIFTUNG'),
    (3034, 'HatchPatternName', 'SOLID'),
    (3034, 'LayerName', 'DR_PARK_UEBERSICHT'),
    (3034, 'EntColor', '3'),
    (1014, 'ShpExchange_ShapeFileName', 'BAEUME'),
    (1014, 'ShpIn_ObjectIdEval', '''<<ART>>'' == ''Linde'''),
    (1014, 'ShpIn_AttributesEval', 'Nummer:=''<<NR>>''|||Hoehe:=<<HOEHE>>'),
    (1014, 'ShpOut_AttributesEval', 'NR:''<<Nummer>>''|||HOEHE:<<Hoehe>>|||ART:''Linde'''),
    (2014, 'ShpExchange_ShapeFileName', 'LEITUNGEN'),
    (2014, 'ShpIn_ObjectIdEval', '''<<MEDIUM>>'' == ''Wasser'''),
    (2014, 'ShpIn_AttributesEval', 'Durchmesser:=<<DN>>|||Material:=''<<MAT>>'''),
    (2014, 'ShpOut_AttributesEval', 'DN:<<Durchmesser>>|||MAT:''<<Material>>''|||MEDIUM:''Wasser'''),
    (3014, 'ShpExchange_ShapeFileName', 'FLAECHEN'),
    (3014, 'ShpIn_ObjectIdEval', '''<<NUTZUNG>>'' == ''Wiese'''),
    (3014, 'ShpIn_AttributesEval', 'Bezeichnung:=''<<NAME>>'''),
    (3014, 'ShpOut_AttributesEval', 'NAME:''<<Bezeichnung>>''|||NUTZUNG:''Wiese'''),
    (1015, 'BlockName', 'OOCPoint'),
    (1015, 'BlockScale', '1'),
    (1015, 'LayerName', 'DR_BAEUME_3D'),
    (2031, 'BlockName', 'OOCPoint'),
    (2031, 'BlockScale', '1'),
    (2031, 'FollowLineDistA', '10'),
    (2031, 'BlockDistIsAbsolute', '1'),
    (2031, 'LayerName', 'DR_ZAUN_PFOSTEN'),
    (2032, 'SymbVertexStart_BlockName', 'OOCPoint'),
    (2032, 'SymbVertexStart_Scale', '1'),
    (2032, 'LayerName', 'DR_ZAUN_ECKEN'),
    (2033, 'BlockName', 'OOCPoint'),
    (2033, 'BlockScale', '2'),
    (2033, 'FollowLineDistA', '1'),
    (2033, 'LayerName', 'DR_ZAUN_TOR'),
    (2034, 'DrawFilterEval', '<<Durchmesser>> < 150'),
    (2034, 'LayerName', 'DR_ZAUN_DUENN'),
    (2035, 'DrawFilterEval', '<<Durchmesser>> >= 150'),
    (2035, 'Width', '1'),
    (2035, 'LayerName', 'DR_ZAUN_DICK'),
    (3015, 'BlockName', 'OOCAnnotation'),
    (3015, 'BlockScale', '1'),
    (3015, 'AttFill', 'TEXT:Wiese'),
    (3015, 'LayerName', 'DR_WIESE_BESCHRIFTUNG'),
    (3024, 'BlockName', 'OOCAnnotation'),
    (3024, 'BlockScale', '1'),
    (3024, 'AttFill', 'TEXT:=<<Bestand>>'),
    (3024, 'LayerName', 'DR_WALD_BESCHRIFTUNG'),
    (3041, 'SegHatchDist', '4'),
    (3041, 'SegHatchDist2', '2'),
    (3041, 'SegAngle', '0'),
    (3041, 'HatchPatternName', 'SOLID'),
    (3041, 'HatchPatternName2', 'SOLID'),
    (3041, 'SegHatchVisible2', '0'),
    (3041, 'LayerName', 'DR_ACKER'),
    (3051, 'BlockName', 'OOCPoint'),
    (3051, 'BlockScale', '-1'),
    (3051, 'BlockDistStr', '5'),
    (3051, 'BlockDistIsAbsolute', '1'),
    (3051, 'LayerName', 'DR_GEBUESCH'),
    (3052, 'DissolveName', 'Gebuesch'),
    (3052, 'LayerName', 'DR_GEBUESCH_UMRISS'),
    (3061, 'Width', '2'),
    (3061, 'HatchPatternName', 'SOLID'),
    (3061, 'LayerName', 'DR_GEBAEUDE_BAND'),
    (3062, 'ThreeDBaseHeightType', '0'),
    (3062, 'ThreeDExtrusionHeightStr', '6'),
    (3062, 'LayerName', 'DR_GEBAEUDE_3D'),
    (3071, 'DgmDestName', 'Baugrube'),
    (3071, 'DgmMoveUpStr', '-2'),
    (3071, 'LayerName', 'DR_BAUGRUBE_DGM'),
    (3081, 'BlockName', '<<SubObjectAnnotations>>'),
    (3081, 'LayerName', 'DR_MISCH_BESCHRIFTUNG');

INSERT INTO OOCDrawingInfo (Name, Value) VALUES
    ('DocTolerance', 0.001),
    ('DocSegment_MaxBulgeDist', 0.05),
    ('DocSegment_MinCircleSegments', 16),
    ('DocRotateReq', 0),
    ('DocDispRepForPlot', 0),
    ('OOCUpdateComlexDispReps', 1),
    ('OOCCalcNeighbourDependingDispReps', 0),
    ('OOCScalesToShow_DispRepShowAll', 1),
    ('OOCUpdate3DDispReps', 0),
    ('OOCDgmName', '');
