-- Stand-in for the ELS system's database (PostgreSQL database els4, loaded once by
-- db-setup.sh): schema domtronic with the tables and views PELSAZO reads over the ELS
-- connection (clsEls4DB.vb), and a few rows. Hex codes are upper case because PostgreSQL
-- compares strings case-sensitively. The licence is the demo serial "0-0-0", so the licence
-- check in clsEls4DB.Get_ELS_Config stops with lg(70).

CREATE SCHEMA domtronic;

CREATE TABLE domtronic.ELS_Config (
    kunden_seriennr varchar(40) NOT NULL,
    kunden_name     varchar(80) NOT NULL,
    max_personen    integer NOT NULL,
    max_user        integer NOT NULL,
    max_mandanten   integer NOT NULL,
    max_geraete     integer NOT NULL,
    optionen        integer NOT NULL
);
CREATE VIEW domtronic.VELS_Config AS
    SELECT kunden_seriennr, kunden_name, max_personen, max_user, max_mandanten, max_geraete, optionen
      FROM domtronic.ELS_Config;

-- One row: S4 language, I3 plant number override, I4 object password, C1..C3 labels,
-- C8 customer description.
CREATE TABLE domtronic.ELS_VarConfig (
    S1 integer, S2 integer, S3 integer, S4 integer, S5 integer, S6 integer, S7 integer, S8 integer,
    I1 integer, I2 integer, I3 integer, I4 integer, I5 integer, I6 integer, I7 integer, I8 integer,
    D1 timestamp, D2 timestamp, D3 timestamp, D4 timestamp,
    D5 timestamp, D6 timestamp, D7 timestamp, D8 timestamp,
    C1 varchar(80), C2 varchar(80), C3 varchar(80), C4 varchar(80),
    C5 varchar(80), C6 varchar(80), C7 varchar(80), C8 varchar(80)
);

-- DeviceTyp 'FF' is an area; DX_S4 is the area group ID.
CREATE TABLE domtronic.Devices (
    DeviceNr       integer PRIMARY KEY,
    DeviceTyp      varchar(2) NOT NULL,
    DeviceSerienNr varchar(8),
    Beschreibung   varchar(80),
    FTagKalenderNr integer,
    DX_S4          integer
);

-- HandheldNr is the DeviceNr of the area the device belongs to.
CREATE TABLE domtronic.Device_Zuordnung (
    DeviceNr   integer PRIMARY KEY,
    HandheldNr integer NOT NULL
);
CREATE VIEW domtronic.VDevice_Zuordnung AS
    SELECT z.DeviceNr, z.HandheldNr, d.DeviceTyp
      FROM domtronic.Device_Zuordnung z JOIN domtronic.Devices d ON d.DeviceNr = z.DeviceNr;

CREATE TABLE domtronic.Device_Rechte (
    StammNr     integer NOT NULL,
    DeviceNr    integer NOT NULL,
    ZeitzonenNr integer NOT NULL,
    PRIMARY KEY (StammNr, DeviceNr)
);
CREATE VIEW domtronic.VDevice_Rechte AS
    SELECT r.StammNr, d.DeviceTyp, r.DeviceNr, r.ZeitzonenNr
      FROM domtronic.Device_Rechte r JOIN domtronic.Devices d ON d.DeviceNr = r.DeviceNr;

-- A group gives its members one time zone on one area.
CREATE TABLE domtronic.Gruppen (
    GruppenNr    integer PRIMARY KEY,
    Beschreibung varchar(80),
    DeviceNr     integer NOT NULL,
    ZeitzonenNr  integer NOT NULL
);
CREATE TABLE domtronic.Stamms_Gruppen (
    StammNr   integer NOT NULL,
    GruppenNr integer NOT NULL,
    PRIMARY KEY (StammNr, GruppenNr)
);
CREATE VIEW domtronic.VStamms_GpZuordnung AS
    SELECT s.StammNr, g.DeviceNr, g.GruppenNr, g.ZeitzonenNr
      FROM domtronic.Stamms_Gruppen s JOIN domtronic.Gruppen g ON g.GruppenNr = s.GruppenNr;

-- Persons with their transponders. StammTyp 00..04 selects SetValidTo_n; TransponderTyp '0C'
-- with ST_S1 = 1 and ST_S2 = -1 is programmable; ST_T1/ST_T2 are written back by PELSAZO.
CREATE TABLE domtronic.Stamms (
    StammNr            integer PRIMARY KEY,
    StammTyp           varchar(2) NOT NULL DEFAULT '00',
    TransponderSNr     varchar(8),
    KartenNr           varchar(20),
    Name               varchar(40) NOT NULL,
    Vorname            varchar(40),
    Feld1              varchar(40),
    Feld2              varchar(40),
    Feld3              varchar(40),
    gesperrt           smallint NOT NULL DEFAULT 0,
    Gueltig_von        timestamp NOT NULL,
    Gueltig_bis        timestamp NOT NULL,
    LetzteAenderung_am timestamp NOT NULL DEFAULT now(),
    TransponderTyp     varchar(2),
    ST_S1              integer,
    ST_S2              integer,
    ST_T1              timestamp,
    ST_T2              timestamp
);

CREATE TABLE domtronic.Zeitzonen (
    ZeitzonenNr   integer PRIMARY KEY,
    ZeitenString  varchar(168) NOT NULL,
    ZeitenString2 varchar(96) NOT NULL
);

CREATE TABLE domtronic.Feiertage (
    FeiertagsNr    integer PRIMARY KEY,
    Datum          date NOT NULL,
    FTagKalenderNr integer NOT NULL
);

CREATE TABLE domtronic.Ferientage (
    FerienNr       integer PRIMARY KEY,
    DatumVon       date NOT NULL,
    DatumBis       date NOT NULL,
    FTagKalenderNr integer NOT NULL
);

INSERT INTO domtronic.ELS_Config VALUES ('0-0-0', 'Demo customer', 50, 5, 1, 10, 8192 + 2048);

INSERT INTO domtronic.ELS_VarConfig (S4, I4, C1, C2, C3, C8)
    VALUES (1, 4660, 'Karte', 'Leser', 'Gruppe', 'Demo site');

-- Device 1 has the device stand-in's default serial; devices 1 and 3 belong to area 2.
INSERT INTO domtronic.Devices VALUES
    (1, '3F', '12345678', 'Reader main entrance', 1, NULL),
    (2, 'FF', NULL, 'Area main building', 1, 1),
    (3, '3F', '12345679', 'Reader side door', 1, NULL);
INSERT INTO domtronic.Device_Zuordnung VALUES (1, 2), (3, 2);

-- Time zone 1: Monday..Friday 07:00-18:00. Time zone 2: every day and special day 00:00-23:59.
INSERT INTO domtronic.Zeitzonen VALUES
    (1, repeat('070018000000000000000000', 5) || repeat('0', 48), repeat('0', 96)),
    (2, repeat('000023590000000000000000', 7), repeat('000023590000000000000000', 4));

INSERT INTO domtronic.Gruppen VALUES (1, 'Staff', 2, 1), (2, 'Service', 2, 2);

INSERT INTO domtronic.Stamms (StammNr, StammTyp, TransponderSNr, KartenNr, Name, Vorname, Feld1,
        gesperrt, Gueltig_von, Gueltig_bis, LetzteAenderung_am, TransponderTyp, ST_S1, ST_S2)
    VALUES
    (1, '00', '0000A001', '1001', 'Mueller', 'Anna', 'Sales', 0,
        '2024-01-01 00:00:00', '2030-12-31 23:59:00', '2025-01-10 08:00:00', '0C', 1, -1),
    (2, '01', '0000A002', '1002', 'Schmidt', 'Jonas', NULL, 0,
        '2024-01-01 00:00:00', '2030-12-31 23:59:00', '2025-01-10 08:05:00', '0C', 1, -1),
    (3, '00', '0000A003', NULL, 'Visitor', NULL, NULL, 1,
        '2024-06-01 00:00:00', '2026-06-30 18:00:00', '2025-01-10 08:10:00', '0C', 1, -1);

INSERT INTO domtronic.Device_Rechte VALUES
    (1, 1, 1), (1, 3, 1),
    (2, 1, 2), (2, 3, 2),
    (3, 1, 1);
INSERT INTO domtronic.Stamms_Gruppen VALUES (1, 1), (2, 2);

INSERT INTO domtronic.Feiertage VALUES
    (1, '2030-12-25', 1), (2, '2030-12-26', 1), (3, '2031-01-01', 1);
INSERT INTO domtronic.Ferientage VALUES
    (1, '2030-07-01', '2030-07-31', 1), (2, '2030-10-14', '2030-10-25', 1);
