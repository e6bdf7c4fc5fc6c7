-- The plug-in's own tables (SQL Server), with the invoice types the code names.

create table T_RV_RECHNUNGEN (
    AutoID int identity(1,1) primary key,
    ParentID int,
    IsPos int,
    Rechnungstyp int,
    ProjektNr varchar(50),
    Bereich varchar(50),
    Bereichtext varchar(255),
    LiegID varchar(20),
    KostenstellenID varchar(50),
    Rechnungsnr varchar(100),
    Rechnungsdatum datetime,
    RechnungsEingangsdatum datetime,
    Auftragsnr varchar(255),
    SatzartID varchar(20),
    VorbuchNr varchar(50),
    VorbuchNrJahr varchar(10),
    Kreditoren varchar(100),
    FirmenID int,
    Firmenname varchar(255),
    FirmaIntern varchar(100),
    Bemerkung varchar(1000),
    Rechnungstext varchar(1000),
    Valutadatum datetime,
    Nettobetrag float,
    Mwst float,
    Bruttobetrag float,
    SkontoNettobetrag float,
    Skonto float,
    SkontoBruttoBetrag float,
    Anweisungsbetrag float,
    IVAOInr varchar(50),
    Genehmigungsart varchar(100),
    DatumReAusgang datetime,
    Abteilung varchar(50),
    Haftruecklass float,
    Prozent float,
    Per datetime,
    Bankverbindung varchar(255),
    DatumGarantie datetime,
    Bauschaden float,
    ProzentBauschaden float,
    Sachbearbeiter varchar(50),
    SachbearbeiterPNR varchar(50),
    Manuell bit,
    Sofortmassnahmen varchar(100),
    KostenartID int,
    Konto_UID uniqueidentifier,
    IsQuittiert bit,
    CRDAT datetime,
    CRUID int,
    CHDAT datetime,
    CHUID int
);

create table T_RV_SATZARTEN (
    AUTOID int identity(1,1) primary key,
    SATZARTID varchar(20),
    SATZARTTEXT varchar(255),
    BUCHUNGSART varchar(10)
);

create table T_RV_RECHNUNGSTYPEN (
    AutoID int identity(1,1) primary key,
    Rechnungstyp varchar(100)
);

create table T_RV_ZUSATZINFO (
    ID int identity(1,1) primary key,
    RechnungsID int,
    Info varchar(255),
    Wert varchar(255),
    Datum datetime,
    Person varchar(100),
    Bemerkung varchar(1000),
    Sort int,
    CRDAT datetime,
    CRUID int,
    CHDAT datetime,
    CHUID int
);

create table T_RV_ZUSATINFO_DEFAULT (
    AutoID int identity(1,1) primary key,
    RechnungstypId int,
    Info varchar(255),
    Sort int,
    CRDAT datetime,
    CRUID int,
    CHDAT datetime,
    CHUID int
);

create table T_RV_FIRMA_INTERN (
    AutoID int identity(1,1) primary key,
    FirmaIntern varchar(100)
);

create table T_RV_KOSTENARTEN (
    AutoID int identity(1,1) primary key,
    Kostenart varchar(100)
);

create table T_RV_SUBKONTO (
    AutoID int identity(1,1) primary key,
    Subkonto varchar(100),
    Subkontonr varchar(50)
);

create table T_FM_KONTEN (
    KONTO_UID uniqueidentifier default newid() primary key,
    KONTO_NR varchar(50),
    KONTO_NAME varchar(255)
);

create table T_FM_KONTEN_BEREICH (
    KONTO_BEREICH_UID uniqueidentifier default newid() primary key,
    KONTO_BEREICH_PARENT_UID uniqueidentifier,
    KONTO_BEREICH_NAME varchar(255),
    KONTO_BEREICH_BESCHREIBUNG varchar(1000)
);

create table T_FM_KONTEN_BEREICH_ASSIGN (
    KONTO_UID uniqueidentifier,
    KONTO_BEREICH_UID uniqueidentifier
);

insert into T_RV_RECHNUNGSTYPEN (Rechnungstyp) values ('Baurechnung');
insert into T_RV_RECHNUNGSTYPEN (Rechnungstyp) values ('Rechnung');
