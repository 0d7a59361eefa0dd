-- ITT database of PELSAZO (PostgreSQL database itt4, loaded once by db-setup.sh).
-- The tables live in schema quadalin. Schema domtronic holds simple views of the same tables,
-- which PostgreSQL can update, so clsEls4DB (domtronic.*) and the rest of the program
-- (quadalin.*) reach the same rows. Unquoted names fold to lower case, so the mixed-case names
-- in the program's SQL match. Column orders follow the program's positional inserts.

CREATE SCHEMA quadalin;

-- One row: the licence copied from ELS (clsEls4DB.Get_ELS_Config).
CREATE TABLE quadalin.ITT_Config (
    Kunden_SerienNr varchar(40),
    Kunden_Name     varchar(80),
    Max_Personen    integer,
    Max_User        integer,
    Max_Mandanten   integer,
    Max_Geraete     integer,
    Optionen        integer
);

-- One row: S1 device number, S2 area group ID, S3 transponder config, S4 language,
-- S5 holiday calendar, I4 object password, C1..C3 labels, C4 device description,
-- C8 customer description (32nd column of the positional insert).
CREATE TABLE quadalin.ITT_VarConfig (
    S1 integer, S2 integer, S3 integer, S4 integer, S5 integer, S6 integer, S7 integer, S8 integer,
    I1 integer, I2 integer, I3 integer, I4 integer, I5 integer, I6 integer, I7 integer, I8 integer,
    D1 timestamp, D2 timestamp, D3 timestamp, D4 timestamp,
    D5 timestamp, D6 timestamp, D7 timestamp, D8 timestamp,
    C1 varchar(80), C2 varchar(80), C3 varchar(80), C4 varchar(80),
    T1 timestamp, T2 timestamp, T3 timestamp,
    C8 varchar(80)
);

-- 21 intervals HHMMHHMM (Monday..Sunday, 3 each) and 12 more (4 special day types, 3 each).
CREATE TABLE quadalin.Zeitzonen (
    ZeitzonenNr   integer PRIMARY KEY,
    ZeitenString  varchar(168) NOT NULL,
    ZeitenString2 varchar(96) NOT NULL
);

-- Funktion: the special day type of the holiday (1 from the ELS copy, the device byte from UDP).
CREATE TABLE quadalin.Feiertage (
    FeiertagsNr integer PRIMARY KEY,
    Datum       date NOT NULL,
    Funktion    smallint
);

CREATE TABLE quadalin.Ferientage (
    FerienNr integer PRIMARY KEY,
    DatumVon date NOT NULL,
    DatumBis date NOT NULL
);

-- Copy of the ELS persons. (TransponderTyp, TransponderSNr) is deliberately not unique: the
-- update branch of the sync can hand a serial on before the old holder's row is processed.
CREATE TABLE quadalin.ITT_Stamms (
    StammNr        integer PRIMARY KEY,
    StammTyp       varchar(2) NOT NULL,
    TransponderTyp varchar(2) NOT NULL,
    TransponderSNr varchar(8) NOT NULL,
    KartenNr       varchar(20),
    Name           varchar(40) NOT NULL,
    Vorname        varchar(40),
    Feld1          varchar(40),
    Feld2          varchar(40),
    Feld3          varchar(40),
    gesperrt       smallint NOT NULL,
    Gueltig_von    timestamp NOT NULL,
    Gueltig_bis    timestamp NOT NULL,
    ITT_ZZone      integer NOT NULL,
    UpdateT1T2     smallint NOT NULL DEFAULT 0,
    ITT_X16        varchar(40),
    ITT_X17        varchar(40),
    ITT_X18        varchar(40),
    ITT_X19        varchar(40),
    ITT_ST_T1      timestamp,
    ITT_ST_T2      timestamp,
    ITT_X22        varchar(40),
    ITT_X23        varchar(40),
    ITT_X24        varchar(40),
    ITT_X25        varchar(40),
    LastChanged    timestamp NOT NULL
);
CREATE INDEX itt_stamms_trs ON quadalin.ITT_Stamms (TransponderTyp, TransponderSNr);

-- Transponders whose person was deleted in ELS; a second log of the same one is a duplicate key.
CREATE TABLE quadalin.DeletedStamms (
    TransponderTyp varchar(2) NOT NULL,
    TransponderSNr varchar(8) NOT NULL,
    KartenNr       varchar(20),
    Name           varchar(40) NOT NULL,
    Vorname        varchar(40),
    LastChanged    timestamp NOT NULL,
    PRIMARY KEY (TransponderTyp, TransponderSNr)
);

-- Encrypted rights data (13 blocks as 416 hex characters) per person.
CREATE TABLE quadalin.TrsProgData (
    StammNr        integer PRIMARY KEY,
    ProgRequired   smallint NOT NULL,
    ProgIncomplete integer NOT NULL,
    IntData        varchar(416) NOT NULL,
    LastChanged    timestamp NOT NULL
);

CREATE SCHEMA domtronic;
CREATE VIEW domtronic.ITT_Config    AS SELECT * FROM quadalin.ITT_Config;
CREATE VIEW domtronic.ITT_VarConfig AS SELECT * FROM quadalin.ITT_VarConfig;
CREATE VIEW domtronic.Zeitzonen     AS SELECT * FROM quadalin.Zeitzonen;
CREATE VIEW domtronic.Feiertage     AS SELECT * FROM quadalin.Feiertage;
CREATE VIEW domtronic.Ferientage    AS SELECT * FROM quadalin.Ferientage;
CREATE VIEW domtronic.ITT_Stamms    AS SELECT * FROM quadalin.ITT_Stamms;
CREATE VIEW domtronic.DeletedStamms AS SELECT * FROM quadalin.DeletedStamms;
CREATE VIEW domtronic.TrsProgData   AS SELECT * FROM quadalin.TrsProgData;
