-- OOC configuration database (OOC_Config_RpOOE.sqlite): themes, objects, attribute definitions,
-- sub-objects, display representations and scales, draw functions and their properties.
-- Plain SQL, sqlite3-compatible. Build: sqlite3 OOC_Config_RpOOE.sqlite < OOC_Config_RpOOE.sql
-- (the start script and the tests do this).
-- IDs ending in VID refer to rows of other tables; ValTypeVID, DefThemeTypeVID and
-- DefDrawFuncVID refer to the meta database (OOCConfigMeta.sql).

-- Display scales: DispScale is the scale denominator (1000 = 1:1000).
CREATE TABLE OOCDispScale (
    ID        INTEGER PRIMARY KEY,
    DispScale REAL NOT NULL,
    Name      TEXT
);

-- Themes. DefThemeTypeVID: 1 point, 2 line, 3 area. DefaultObjectVID: the object islands and
-- de-dedicated areas get (NULL: none). OOCLayerName: layer of the GIS geometry.
CREATE TABLE OOCTheme (
    ID               INTEGER PRIMARY KEY,
    Name             TEXT NOT NULL,
    Description      TEXT,
    DefThemeTypeVID  INTEGER NOT NULL,
    DefaultObjectVID INTEGER,
    OOCLayerName     TEXT,
    SortOrder        INTEGER DEFAULT 0
);

-- Objects of a theme.
CREATE TABLE OOCObject (
    ID                         INTEGER PRIMARY KEY,
    ThemeVID                   INTEGER NOT NULL,
    Name                       TEXT NOT NULL,
    Description                TEXT,
    HoldsSubObjectsSameTheme   INTEGER DEFAULT 0,
    HoldsSubObjectsOtherThemes INTEGER DEFAULT 0,
    SortOrder                  INTEGER DEFAULT 0
);

-- Attribute definitions. ObjectVID NULL: global attribute of every object of ThemeVID.
-- ValList: choices separated by ';'. IsConstant: not edited, not stored with the geometry.
CREATE TABLE OOCObjectAttribute (
    ID          INTEGER PRIMARY KEY,
    ThemeVID    INTEGER NOT NULL,
    ObjectVID   INTEGER,
    Name        TEXT NOT NULL,
    Description TEXT,
    ValTypeVID  INTEGER,
    ValDefault  TEXT,
    ValList     TEXT,
    IsConstant  INTEGER DEFAULT 0,
    SortOrder   INTEGER DEFAULT 0
);

-- Default sub-objects of composed objects, in order.
CREATE TABLE OOCSubObject (
    ID           INTEGER PRIMARY KEY,
    ObjectVID    INTEGER NOT NULL,
    SubObjectVID INTEGER NOT NULL,
    SortOrder    INTEGER DEFAULT 0
);

-- Display representations; IsForExchange marks the ones used only for shape exchange.
CREATE TABLE OOCDispRep (
    ID            INTEGER PRIMARY KEY,
    Name          TEXT NOT NULL,
    Description   TEXT,
    DispScaleVID  INTEGER NOT NULL,
    IsForExchange INTEGER DEFAULT 0,
    SortOrder     INTEGER DEFAULT 0
);

-- Themes drawn by a display representation.
CREATE TABLE OOCDispRepTheme (
    DispRepVID INTEGER NOT NULL,
    ThemeVID   INTEGER NOT NULL,
    PRIMARY KEY (DispRepVID, ThemeVID)
);

-- Draw functions (and exchange functions) of an object in a display representation.
CREATE TABLE OOCObjectDrawFunc (
    ID                   INTEGER PRIMARY KEY,
    ObjectVID            INTEGER NOT NULL,
    DispRepVID           INTEGER NOT NULL,
    DefDrawFuncVID       INTEGER NOT NULL,
    Description          TEXT,
    IsNeighbourDepending INTEGER DEFAULT 0,
    GridTxt              TEXT,
    IsErased             INTEGER DEFAULT 0,
    SortOrder            INTEGER DEFAULT 0
);

-- Properties of a draw function (OOCObjectDrawFuncPropA); a property without a row has its default.
CREATE TABLE OOCObjectDrawFuncProp (
    DrawFuncVID INTEGER NOT NULL,
    PropName    TEXT NOT NULL,
    PropValue   TEXT,
    PRIMARY KEY (DrawFuncVID, PropName)
);

-- ---------------------------------------------------------------------------------------------
-- Sample
-- ---------------------------------------------------------------------------------------------
INSERT INTO OOCDispScale (ID, DispScale, Name) VALUES
 (5,  500,   '1:500'),
 (7,  1000,  '1:1000'),
 (8,  2000,  '1:2000'),
 (10, 5000,  '1:5000'),
 (12, 10000, '1:10000');

INSERT INTO OOCTheme (ID, Name, Description, DefThemeTypeVID, DefaultObjectVID, OOCLayerName, SortOrder) VALUES
 (100,       'GV_OOE_FLWI_Widmung', 'Flächenwidmung (Flächenthema)',         3, 1009,    'X_RA_FW_FLWI_G', 1),
 (400,       'GV_OOE_NUTZ_Nutzung', 'Nutzung (Flächenthema)',                3, 4009,    'X_RA_NU_NUTZ_G', 2),
 (800000001, 'KA_Haltungen',        'Kanalhaltungen (Linienthema)',          2, NULL,    'X_KA_HALT_G',    3),
 (300,       'GV_ALLG_Baeume',      'Bäume (Punktthema)',                    1, NULL,    'X_AL_BAUM_G',    4),
 (9910200,   'GV_ALLG_Adressen',    'Adressflächen (Flächenthema)',          3, 9910209, 'X_AL_ADR_G',     5),
 (500,       'GV_ZV_FWG2_Geschosse', 'Mehrgeschossige Widmung (Flächenthema)', 3, 5009,  'P_RA_FW_FWG2___LP', 6);

INSERT INTO OOCObject (ID, ThemeVID, Name, Description, HoldsSubObjectsSameTheme, HoldsSubObjectsOtherThemes, SortOrder) VALUES
 (1001, 100, 'Wohngebiet',                    'Bauland Wohngebiet (W)',                 0, 0, 1),
 (1002, 100, 'Grünland',                      'Grünland Landwirtschaft (GL)',           0, 0, 2),
 (1003, 100, 'Mischgebiet (zusammengesetzt)', 'Wohngebiet und Grünland übereinander',   1, 0, 3),
 (1009, 100, 'Insel/Entwidmet',               'Insel bzw. entwidmete Fläche',           0, 0, 9),
 (4001, 400, 'Wohnnutzung',                   'Nutzung Wohnen',                         0, 0, 1),
 (4002, 400, 'Landwirtschaft',                'Nutzung Landwirtschaft',                 0, 0, 2),
 (4009, 400, 'Insel/Entwidmet',               'Insel bzw. ohne Nutzung',                0, 0, 9),
 (2001, 800000001, 'Mischwasserkanal',        'Haltung Mischwasser',                    0, 0, 1),
 (2002, 800000001, 'Regenwasserkanal',        'Haltung Regenwasser',                    0, 0, 2),
 (3001, 300, 'Laubbaum',                      'Einzelbaum Laubholz',                    0, 0, 1),
 (3002, 300, 'Nadelbaum',                     'Einzelbaum Nadelholz',                   0, 0, 2),
 (9910201, 9910200, 'Adressfläche',           'Fläche mit Adresse',                     0, 0, 1),
 (9910209, 9910200, 'Insel/Entwidmet',        'Fläche ohne Adresse',                    0, 0, 9),
 (5001, 500, 'Wohnen im Geschoss',            'Geschosswidmung Wohnen',                 0, 0, 1),
 (5002, 500, 'Geschäft im Geschoss',          'Geschosswidmung Geschäftsnutzung',       0, 0, 2),
 (5009, 500, 'Insel/Entwidmet',               'ohne Geschosswidmung',                   0, 0, 9);

-- ValTypeVID: 1 Text, 2 Int32, 3 Double, 4 Boolean (meta OOCMetaValType).
INSERT INTO OOCObjectAttribute (ID, ThemeVID, ObjectVID, Name, Description, ValTypeVID, ValDefault, ValList, IsConstant, SortOrder) VALUES
 (1,  100, NULL, 'Z_INDEX',                 'Index der Widmung',                        1, '',    '', 0, 1),
 (2,  100, NULL, 'Z_TEXT',                  'Beschriftung',                             1, '',    '', 0, 2),
 (3,  100, NULL, 'Z_TEXTLEGENDE',           'Legendentext',                             1, '',    '', 0, 3),
 (4,  100, NULL, 'GeschossNr',              'Geschoss (mehrgeschossige Widmung)',       2, '0',   '', 0, 4),
 (5,  100, NULL, 'NutzungsUeberschreibung', 'Nutzung überschreibt Widmung',             1, '',    ';Ja', 0, 5),
 (6,  100, 1001, 'Bebauungsdichte',         'Geschossflächenzahl',                      3, '0.4', '', 0, 6),
 (7,  100, 1002, 'Widmungsart',             'Art des Grünlands',                        1, 'Landwirtschaft', 'Landwirtschaft;Grünzug;Erholung', 0, 6),
 (8,  100, 1001, 'Kategorie',               'Widmungskategorie',                        1, 'W',   '', 1, 7),
 (9,  400, NULL, 'Nutzungsart',             'Art der Nutzung',                          1, '',    'Wohnen;Landwirtschaft;Gewerbe', 0, 1),
 (10, 800000001, NULL, 'HaltungNr',         'Haltungsnummer',                           1, '',    '', 0, 1),
 (11, 800000001, NULL, 'DN',                'Nennweite in mm',                          2, '300', '200;250;300;400;500', 0, 2),
 (12, 800000001, NULL, 'Material',          'Rohrmaterial',                             1, 'Beton', 'Beton;Steinzeug;PVC;PE', 0, 3),
 (13, 300, NULL, 'Art',                     'Baumart',                                  1, '',    '', 0, 1),
 (14, 300, NULL, 'Hoehe',                   'Baumhöhe in m',                            3, '10',  '', 0, 2),
 (15, 9910200, NULL, 'AdrStrasse',          'Straßenname',                              1, '',    '', 0, 1),
 (16, 9910200, NULL, 'AdrHausnummer',       'Hausnummer',                               1, '',    '', 0, 2),
 (17, 500, NULL, 'GeschossNr',              'Geschoss',                                 2, '0',   '', 0, 1),
 (18, 500, NULL, 'GechossName',             'Bezeichnung des Geschosses',               1, '',    '', 0, 2),
 (19, 500, NULL, 'Z_INDEX',                 'Index der Widmung',                        1, '',    '', 0, 3),
 (20, 500, NULL, 'Z_TEXT',                  'Beschriftung',                             1, '',    '', 0, 4),
 (21, 500, NULL, 'Z_TEXT_LEGENDE',          'Legendentext',                             1, '',    '', 0, 5),
 (22, 500, NULL, 'Adresse',                 'Adresse',                                  1, '',    '', 0, 6),
 (23, 500, NULL, 'Besitzer',                'Besitzer',                                 1, '',    '', 0, 7);

INSERT INTO OOCSubObject (ID, ObjectVID, SubObjectVID, SortOrder) VALUES
 (1, 1003, 1001, 1),
 (2, 1003, 1002, 2);

INSERT INTO OOCDispRep (ID, Name, Description, DispScaleVID, IsForExchange, SortOrder) VALUES
 (1, 'Standard',       'Plandarstellung 1:1000',           7,  0, 1),
 (2, 'Übersicht',      'Übersichtsdarstellung 1:5000',     10, 0, 2),
 (3, 'Shape-Austausch', 'Shape-Import/-Export',           7,  1, 3);

INSERT INTO OOCDispRepTheme (DispRepVID, ThemeVID) VALUES
 (1, 100), (1, 400), (1, 800000001), (1, 300), (1, 9910200), (1, 500),
 (2, 100), (2, 400), (2, 800000001), (2, 300), (2, 9910200), (2, 500),
 (3, 100), (3, 800000001);

-- DefDrawFuncVID (meta OOCMetaDefDrawFunc): 1 PLine, 2 OutlineDissolved, 5 FillSingle, 10 SetBlock,
-- 17 SymbAtLineVertex, 22 AnnotationText, 30 ShpImportGeom, 31 ShpImportAnnotation.
INSERT INTO OOCObjectDrawFunc (ID, ObjectVID, DispRepVID, DefDrawFuncVID, Description, IsNeighbourDepending, GridTxt, IsErased, SortOrder) VALUES
 (1,  1001, 1, 5,  'Wohngebiet Füllung',        0, '', 0, 1),
 (2,  1001, 1, 1,  'Wohngebiet Kontur',         0, '', 0, 2),
 (3,  1001, 1, 22, 'Wohngebiet Beschriftung',   0, '', 0, 3),
 (4,  1002, 1, 5,  'Grünland Füllung',          0, '', 0, 1),
 (5,  1002, 1, 1,  'Grünland Kontur',           0, '', 0, 2),
 (6,  1003, 1, 5,  'Mischgebiet Füllung',       0, '', 0, 1),
 (7,  1003, 1, 1,  'Mischgebiet Kontur',        0, '', 0, 2),
 (8,  1009, 1, 1,  'Insel Kontur',              0, '', 0, 1),
 (9,  1001, 2, 2,  'Widmung aufgelöst',         1, '', 0, 1),
 (10, 1002, 2, 2,  'Widmung aufgelöst',         1, '', 0, 1),
 (11, 1001, 3, 30, 'Shape Wohngebiet',          0, 'W',  0, 1),
 (12, 1002, 3, 30, 'Shape Grünland',            0, 'GL', 0, 1),
 (13, 1001, 3, 31, 'Shape Beschriftung W',      0, 'W Text', 0, 2),
 (20, 4001, 1, 5,  'Wohnnutzung Füllung',       0, '', 0, 1),
 (21, 4001, 1, 1,  'Wohnnutzung Kontur',        0, '', 0, 2),
 (22, 4002, 1, 5,  'Landwirtschaft Füllung',    0, '', 0, 1),
 (23, 4002, 1, 1,  'Landwirtschaft Kontur',     0, '', 0, 2),
 (24, 4009, 1, 1,  'Insel Kontur',              0, '', 0, 1),
 (30, 2001, 1, 1,  'Mischwasser Linie',         0, '', 0, 1),
 (31, 2001, 1, 17, 'Mischwasser Schächte',      0, '', 0, 2),
 (32, 2002, 1, 1,  'Regenwasser Linie',         0, '', 0, 1),
 (33, 2001, 2, 1,  'Mischwasser Übersicht',     0, '', 0, 1),
 (34, 2002, 2, 1,  'Regenwasser Übersicht',     0, '', 0, 1),
 (35, 2001, 3, 30, 'Shape Mischwasser',         0, 'MW', 0, 1),
 (40, 3001, 1, 10, 'Laubbaum Symbol',           0, '', 0, 1),
 (41, 3001, 1, 22, 'Laubbaum Höhe',             0, '', 0, 2),
 (42, 3002, 1, 10, 'Nadelbaum Symbol',          0, '', 0, 1),
 (43, 3001, 2, 10, 'Laubbaum Übersicht',        0, '', 0, 1),
 (44, 3002, 2, 10, 'Nadelbaum Übersicht',       0, '', 0, 1),
 (50, 9910201, 1, 1, 'Adressfläche Kontur',     0, '', 0, 1),
 (51, 9910209, 1, 1, 'Insel Kontur',            0, '', 0, 1);

-- EntTrueColor: RGB as a number (R*65536 + G*256 + B), the colour OOCFdoColorize gives shape features; it matches EntColor.
INSERT INTO OOCObjectDrawFuncProp (DrawFuncVID, PropName, PropValue) VALUES
 (1,  'LayerName', 'P_RA_FW_FLWI_F'), (1, 'HatchPatternName', 'SOLID'), (1, 'EntColor', '30'), (1, 'EntTrueColor', '16744192'), (1, 'EntTransparency', '50'), (1, 'DrawOrderFinal', '10'),
 (2,  'LayerName', 'P_RA_FW_FWG2___LP'), (2, 'Width', '0.35'), (2, 'PLineWidth1', '0.35'), (2, 'EntColor', '30'), (2, 'EntTrueColor', '16744192'), (2, 'DrawOrderFinal', '60'),
 (3,  'LayerName', 'P_RA_FW_FLWI_T'), (3, 'TextValue', 'W'), (3, 'TextHeight', '2.5'), (3, 'TextStyle', 'Standard'), (3, 'TextHorizontalAlignment', 'M'), (3, 'TextVerticalAlignment', 'M'), (3, 'DrawOrderFinal', '90'),
 (4,  'LayerName', 'P_RA_FW_FLWI_F'), (4, 'HatchPatternName', 'ANSI31'), (4, 'HatchPatternScale', '2'), (4, 'HatchPatternAngle', '45'), (4, 'EntColor', '3'), (4, 'EntTrueColor', '65280'), (4, 'DrawOrderFinal', '10'),
 (5,  'LayerName', 'P_RA_FW_FWG2___LP'), (5, 'Width', '0.25'), (5, 'EntColor', '3'), (5, 'EntTrueColor', '65280'), (5, 'DrawOrderFinal', '60'),
 (6,  'LayerName', 'P_RA_FW_FLWI_F'), (6, 'HatchPatternName', 'ANSI37'), (6, 'EntColor', '40'), (6, 'FillFromSubObjects', '1'), (6, 'DrawOrderFinal', '10'),
 (7,  'LayerName', 'P_RA_FW_FWG2___LP'), (7, 'Width', '0.35'), (7, 'EntColor', '40'), (7, 'DrawOrderFinal', '60'),
 (8,  'LayerName', 'P_RA_FW_FLWI_I'), (8, 'EntLineType', 'DASHED'), (8, 'EntColor', '8'), (8, 'DrawOrderFinal', '55'),
 (9,  'LayerName', 'P_RA_FW_FLWI_UE'), (9, 'DissolveName', 'FLWI'), (9, 'DissolveOOCObjIDs', '1001;1002'), (9, 'Width', '0.5'), (9, 'EntColor', '1'), (9, 'EntTrueColor', '16711680'),
 (10, 'LayerName', 'P_RA_FW_FLWI_UE'), (10, 'DissolveName', 'FLWI'), (10, 'DissolveOOCObjIDs', '1001;1002'), (10, 'Width', '0.5'), (10, 'EntColor', '1'), (10, 'EntTrueColor', '16711680'),
 (11, 'ShpExchange_ShapeFileName', 'FLWI_Widmung'), (11, 'ShpIn_ObjectIdEval', '"[WIDMUNG]" == "W"'), (11, 'ShpIn_AttributesEval', 'Z_INDEX:[Z_INDEX]|||Z_TEXT:[Z_TEXT]'), (11, 'ShpOut_AttributesEval', 'WIDMUNG:W|||Z_INDEX:<<Z_INDEX>>|||Z_TEXT:<<Z_TEXT>>|||FLAECHE:<<OOCEntArea>>'),
 (12, 'ShpExchange_ShapeFileName', 'FLWI_Widmung'), (12, 'ShpIn_ObjectIdEval', '"[WIDMUNG]" == "GL"'), (12, 'ShpIn_AttributesEval', 'Z_INDEX:[Z_INDEX]|||Widmungsart:[ART]'), (12, 'ShpOut_AttributesEval', 'WIDMUNG:GL|||Z_INDEX:<<Z_INDEX>>|||ART:<<Widmungsart>>|||FLAECHE:<<OOCEntArea>>'),
 (13, 'ShpExchange_ShapeFileName', 'FLWI_Text'), (13, 'ShpIn_ObjectIdEval', '"[TEXT]" == "W"'), (13, 'ShpIn_RotationEval', '[ROT]'), (13, 'ShpIn_AnnoScale', '1'), (13, 'ShpIn_AnnoDisplayScaleFilter', 'Alle'), (13, 'ShpIn_DispAbs_AsAnnoPosition', '0'),
 (20, 'LayerName', 'P_RA_NU_NUTZ_F'), (20, 'HatchPatternName', 'SOLID'), (20, 'EntColor', '31'), (20, 'EntTransparency', '60'), (20, 'DrawOrderFinal', '5'),
 (21, 'LayerName', 'P_RA_NU_NUTZ_L'), (21, 'EntColor', '31'), (21, 'DrawOrderFinal', '50'),
 (22, 'LayerName', 'P_RA_NU_NUTZ_F'), (22, 'HatchPatternName', 'SOLID'), (22, 'EntColor', '92'), (22, 'EntTransparency', '60'), (22, 'DrawOrderFinal', '5'),
 (23, 'LayerName', 'P_RA_NU_NUTZ_L'), (23, 'EntColor', '92'), (23, 'DrawOrderFinal', '50'),
 (24, 'LayerName', 'P_RA_NU_NUTZ_I'), (24, 'EntLineType', 'DASHED'), (24, 'EntColor', '8'),
 (30, 'LayerName', 'P_KA_HALT_MW'), (30, 'PLineWidth1', '0.5'), (30, 'Width', '0.5'), (30, 'EntColor', '1'), (30, 'EntTrueColor', '16711680'), (30, 'DrawOrderFinal', '70'),
 (31, 'LayerName', 'P_KA_SCHACHT'), (31, 'SymbVertexStart_BlockName', 'OOC_Schacht'), (31, 'SymbVertexStart_Scale', '1'), (31, 'SymbVertexEnd_BlockName', 'OOC_Schacht'), (31, 'SymbVertexEnd_Scale', '1'), (31, 'SymbVertexStart_AngleType', 'EQUAL_TO_SEGMENT'), (31, 'SymbVertexEnd_AngleType', 'EQUAL_TO_SEGMENT'), (31, 'DrawOrderFinal', '80'),
 (32, 'LayerName', 'P_KA_HALT_RW'), (32, 'PLineWidth1', '0.35'), (32, 'Width', '0.35'), (32, 'EntColor', '5'), (32, 'DrawOrderFinal', '70'),
 (33, 'LayerName', 'P_KA_HALT_UE'), (33, 'EntColor', '1'), (33, 'EntTrueColor', '16711680'),
 (34, 'LayerName', 'P_KA_HALT_UE'), (34, 'EntColor', '5'),
 (35, 'ShpExchange_ShapeFileName', 'KA_Haltungen'), (35, 'ShpIn_ObjectIdEval', '"[ART]" == "MW"'), (35, 'ShpIn_AttributesEval', 'HaltungNr:[NR]|||DN:[DN]'), (35, 'ShpOut_AttributesEval', 'ART:MW|||NR:<<HaltungNr>>|||DN:<<DN>>'),
 (40, 'LayerName', 'P_AL_BAUM'), (40, 'BlockName', 'OOC_Laubbaum'), (40, 'BlockScale', '1'), (40, 'DrawOrderFinal', '80'),
 (41, 'LayerName', 'P_AL_BAUM_T'), (41, 'TextValue', 'Baum'), (41, 'TextHeight', '1.8'), (41, 'TextStyle', 'Standard'), (41, 'DrawOrderFinal', '90'),
 (42, 'LayerName', 'P_AL_BAUM'), (42, 'BlockName', 'OOC_Nadelbaum'), (42, 'BlockScale', '1'), (42, 'DrawOrderFinal', '80'),
 (43, 'LayerName', 'P_AL_BAUM_UE'), (43, 'BlockName', 'OOC_Laubbaum'), (43, 'BlockScale', '0.5'),
 (44, 'LayerName', 'P_AL_BAUM_UE'), (44, 'BlockName', 'OOC_Nadelbaum'), (44, 'BlockScale', '0.5'),
 (50, 'LayerName', 'P_AL_ADR_L'), (50, 'EntColor', '6'),
 (51, 'LayerName', 'P_AL_ADR_I'), (51, 'EntLineType', 'DASHED'), (51, 'EntColor', '8');
