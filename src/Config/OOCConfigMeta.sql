-- Meta database of the OOC configuration (OOCConfigMeta.sqlite): the value lists that the rows of the
-- configuration database (OOCConfig.sql) refer to by value ID (the columns ending in VID) or by list name.
-- Every column of a row is read by its name: a definition row becomes a type descriptor
-- (OOCTheme.OOCDefThemeType, OOCObjectDrawFunc.OOCDefDrawFunc, the attribute's "AttType"), so a column added
-- here is readable there without code.
-- Remake the database from this file: src/Config/remake (see the README, "Configuration").

-- Kinds of theme (OOCTheme.DefThemeTypeVID). ID is also the geometry a new object of the theme takes
-- (OOCBaseClass.GeomType: 1 point, 2 line, 3 closed line for areas).
CREATE TABLE DefThemeType (
    ID          INTEGER PRIMARY KEY,
    Name        TEXT NOT NULL,
    Description TEXT NOT NULL DEFAULT ''
);

-- Draw functions (OOCObjectDrawFunc.DefDrawFuncVID). Name selects the drawing code (OOCDrawFunc.vb,
-- compared upper-cased); DrawFuncPropsSubType names the class of OOCDrawFuncPropsSubType
-- (PLine, PLineDissolved, Hatch, HatchSegmented, TextAnno, BlockRefAnno, ImportGeom, ImportAnnotation,
-- or '' for none).
CREATE TABLE DefDrawFunc (
    ID                   INTEGER PRIMARY KEY,
    Name                 TEXT NOT NULL,
    Description          TEXT NOT NULL DEFAULT '',
    DrawFuncPropsSubType TEXT NOT NULL DEFAULT ''
);

-- Kinds of attribute (OOCAttribute.AttTypeVID): text, number, value list (values from ValueList by the
-- attribute's ValListName), formula (ValDefault is "=" followed by a JavaScript formula with <<Attribute>>
-- placeholders).
CREATE TABLE DefAttType (
    ID          INTEGER PRIMARY KEY,
    Name        TEXT NOT NULL,
    Description TEXT NOT NULL DEFAULT ''
);

-- The values of the value lists, in SortOrder.
CREATE TABLE ValueList (
    ListName    TEXT NOT NULL,
    Value       TEXT NOT NULL,
    Description TEXT NOT NULL DEFAULT '',
    SortOrder   INTEGER NOT NULL DEFAULT 0,
    PRIMARY KEY (ListName, Value)
);

INSERT INTO DefThemeType (ID, Name, Description) VALUES
    (1, 'Punkt', 'Punktthema'),
    (2, 'Linie', 'Linienthema'),
    (3, 'Fläche', 'Flächenthema (geschlossene Linien)');

INSERT INTO DefDrawFunc (ID, Name, Description, DrawFuncPropsSubType) VALUES
    (1, 'PLine', 'Umriss als Polylinie', 'PLine'),
    (2, 'OutlineDissolved', 'Umriss der verschmolzenen Flächen', 'PLineDissolved'),
    (3, 'Band', 'Band entlang des Umrisses', ''),
    (4, 'BandDissolved', 'Band entlang des verschmolzenen Umrisses', ''),
    (5, 'FillSingle', 'Schraffur der Fläche', 'Hatch'),
    (6, 'FillDissolved', 'Schraffur der verschmolzenen Flächen', 'Hatch'),
    (7, 'FillSingleSegmented', 'Streifenschraffur', 'HatchSegmented'),
    (8, 'FillSingleBlocks', 'Blockraster in der Fläche', ''),
    (9, 'FillSingleBlocks3D', 'Blockraster in der Fläche (3D)', ''),
    (10, 'SymbFollowLine', 'Symbole entlang der Linie', ''),
    (11, 'SymbFollowLine3D', 'Symbole entlang der Linie (3D)', ''),
    (12, 'SymbFollowLineDissolved', 'Symbole entlang des verschmolzenen Umrisses', ''),
    (13, 'SetBlock_Start', 'Symbol am Linienanfang', ''),
    (14, 'SetBlock_End', 'Symbol am Linienende', ''),
    (15, 'SetBlock', 'Punktsymbol', ''),
    (16, 'SetBlock3D', 'Punktsymbol (3D)', ''),
    (17, 'SymbAtLineVertex', 'Symbole an den Stützpunkten', ''),
    (18, 'SymbAtLineVertexDissolved', 'Symbole an den Stützpunkten des verschmolzenen Umrisses', ''),
    (19, 'Extrude', '3D-Körper', ''),
    (20, 'DgmSplit', 'Geländemodell teilen', ''),
    (21, 'DgmGrading', 'Geländemodellierung', ''),
    (22, 'AnnotationText', 'Beschriftung als Text', 'TextAnno'),
    (23, 'AnnotationBlock', 'Beschriftung als Block', 'BlockRefAnno'),
    (24, 'ShpImportGeom', 'Austausch: Geometrie aus Shapefile', 'ImportGeom');

INSERT INTO DefAttType (ID, Name, Description) VALUES
    (1, 'Text', 'Text'),
    (2, 'Zahl', 'Zahl'),
    (3, 'Werteliste', 'Wert aus einer Werteliste'),
    (4, 'Formel', 'berechneter Wert (Formel)');

INSERT INTO ValueList (ListName, Value, Description, SortOrder) VALUES
    ('Laubbaumart', 'Linde', 'Linde', 1),
    ('Laubbaumart', 'Ahorn', 'Ahorn', 2),
    ('Laubbaumart', 'Eiche', 'Eiche', 3),
    ('Nadelbaumart', 'Fichte', 'Fichte', 1),
    ('Nadelbaumart', 'Kiefer', 'Kiefer', 2),
    ('Material', 'PE', 'Polyethylen', 1),
    ('Material', 'GG', 'Grauguss', 2),
    ('Material', 'ST', 'Stahl', 3),
    ('Waldart', 'Mischwald', 'Mischwald', 1),
    ('Waldart', 'Nadelwald', 'Nadelwald', 2);
