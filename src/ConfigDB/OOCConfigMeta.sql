-- OOC meta database (OOCConfigMeta.sqlite): the definitions the configuration refers to.
-- Plain SQL, sqlite3-compatible. Build: sqlite3 OOCConfigMeta.sqlite < OOCConfigMeta.sql
-- (the start script and the tests do this).

-- Theme types (OOCTheme.DefThemeTypeVID).
CREATE TABLE OOCMetaThemeType (
    ID          INTEGER PRIMARY KEY,
    Name        TEXT NOT NULL,
    Description TEXT
);
INSERT INTO OOCMetaThemeType (ID, Name, Description) VALUES
 (1, 'Punkt',      'Punktthema: Punkte, Blockreferenzen, Texte'),
 (2, 'Linie',      'Linienthema: Polylinien, Linien, Kreise'),
 (3, 'Fläche',     'Flächenthema: geschlossene Polylinien, Kreise'),
 (4, 'FDO-Fläche', 'Flächenthema aus FDO-Polygonen'),
 (5, 'Geomap',     'Geomap-Thema');

-- Value types of attribute definitions (OOCObjectAttribute.ValTypeVID); NetType is the .NET type name.
CREATE TABLE OOCMetaValType (
    ID      INTEGER PRIMARY KEY,
    Name    TEXT NOT NULL,
    NetType TEXT NOT NULL
);
INSERT INTO OOCMetaValType (ID, Name, NetType) VALUES
 (1, 'Text',       'System.String'),
 (2, 'Ganzzahl',   'System.Int32'),
 (3, 'Zahl',       'System.Double'),
 (4, 'Ja/Nein',    'System.Boolean'),
 (5, 'Datum',      'System.DateTime');

-- Draw function definitions (OOCObjectDrawFunc.DefDrawFuncVID). Name selects the drawing routine,
-- PropsSubType the property subtype class (empty: none of the special kinds).
CREATE TABLE OOCMetaDefDrawFunc (
    ID           INTEGER PRIMARY KEY,
    Name         TEXT NOT NULL UNIQUE,
    Description  TEXT,
    PropsSubType TEXT
);
INSERT INTO OOCMetaDefDrawFunc (ID, Name, Description, PropsSubType) VALUES
 (1,  'PLine',                     'Polylinie (Kontur)',                         'OOCObjectDrawFuncProps_PLine'),
 (2,  'OutlineDissolved',          'Polylinie, Grenzen aufgelöst',               'OOCObjectDrawFuncProps_PLineDissolved'),
 (3,  'Band',                      'Band entlang der Kontur',                    'OOCObjectDrawFuncProps_Band'),
 (4,  'BandDissolved',             'Band, Grenzen aufgelöst',                    'OOCObjectDrawFuncProps_BandDissolved'),
 (5,  'FillSingle',                'Füllung/Schraffur',                          'OOCObjectDrawFuncProps_Hatch'),
 (6,  'FillDissolved',             'Füllung, Grenzen aufgelöst',                 'OOCObjectDrawFuncProps_HatchDissolved'),
 (7,  'FillSingleSegmented',       'segmentierte Schraffur',                     'OOCObjectDrawFuncProps_HatchSegmented'),
 (8,  'FillSingleBlocks',          'Füllung mit Blöcken',                        ''),
 (9,  'FillSingleBlocks3D',        'Füllung mit Blöcken (3D)',                   ''),
 (10, 'SetBlock',                  'Block am Punkt',                             'OOCObjectDrawFuncProps_BlockRef'),
 (11, 'SetBlock_Start',            'Block am Linienanfang',                      'OOCObjectDrawFuncProps_BlockRef'),
 (12, 'SetBlock_End',              'Block am Linienende',                        'OOCObjectDrawFuncProps_BlockRef'),
 (13, 'SetBlock3D',                'Block am Punkt (3D)',                        'OOCObjectDrawFuncProps_BlockRef'),
 (14, 'SymbFollowLine',            'Symbole entlang der Linie',                  ''),
 (15, 'SymbFollowLine3D',          'Symbole entlang der Linie (3D)',             ''),
 (16, 'SymbFollowLineDissolved',   'Symbole entlang der aufgelösten Linie',      ''),
 (17, 'SymbAtLineVertex',          'Symbole an Linienstützpunkten',              ''),
 (18, 'SymbAtLineVertexDissolved', 'Symbole an Stützpunkten, aufgelöst',         ''),
 (19, 'Extrude',                   'Extrusion (3D)',                             ''),
 (20, 'DgmSplit',                  'DGM teilen',                                 ''),
 (21, 'DgmGrading',                'DGM Verschneidung',                          ''),
 (22, 'AnnotationText',            'Beschriftung als Text',                      'OOCObjectDrawFuncProps_TextAnno'),
 (23, 'AnnotationBlock',           'Beschriftung als Block',                     'OOCObjectDrawFuncProps_BlockRefAnno'),
 (30, 'ShpImportGeom',             'Shape-Austausch: Geometrie',                 'OOCObjectExchangeFunc_ImportGeom'),
 (31, 'ShpImportAnnotation',       'Shape-Austausch: Beschriftung',              'OOCObjectExchangeFunc_ImportAnnotation');
