-- The tables and columns that the web client reads. The organisation's desktop client fills them.
-- Dates are text 'dd.mm.yyyy'; an empty completion date (Dsnk0, datisp0) means not done.

CREATE TABLE login9 (
    [key]    nvarchar(255) NOT NULL DEFAULT '',
    text     nvarchar(255) NOT NULL DEFAULT '',
    parent   nvarchar(255) NOT NULL DEFAULT '',
    viv      bit NOT NULL DEFAULT 0,
    usv      decimal(18,0) NOT NULL DEFAULT 0,
    ispolyes bit NOT NULL DEFAULT 0,
    nono     decimal(18,0) NOT NULL DEFAULT 0
);

CREATE TABLE login10 (
    usv  decimal(18,0) NOT NULL DEFAULT 0,
    text nvarchar(255) NOT NULL DEFAULT '',
    kl   bit NOT NULL DEFAULT 0
);

CREATE TABLE usebases (
    nono decimal(18,0) NOT NULL DEFAULT 0,
    naim nvarchar(255) NOT NULL DEFAULT '',
    vib  bit NOT NULL DEFAULT 0,
    nn   decimal(18,0) NOT NULL DEFAULT 0
);

CREATE TABLE rekv (
    nn   decimal(18,0) NOT NULL DEFAULT 0,
    naim nvarchar(255) NOT NULL DEFAULT '',
    pre1 nvarchar(255) NOT NULL DEFAULT '',
    pre2 nvarchar(255) NOT NULL DEFAULT '',
    pre3 nvarchar(255) NOT NULL DEFAULT '',
    pos1 nvarchar(255) NOT NULL DEFAULT '',
    pos2 nvarchar(255) NOT NULL DEFAULT '',
    pos3 nvarchar(255) NOT NULL DEFAULT ''
);

CREATE TABLE vx (
    nom       decimal(18,0) NOT NULL DEFAULT 0,
    org       decimal(18,0) NOT NULL DEFAULT 0,
    nmestonah nvarchar(255) NOT NULL DEFAULT '',
    datt0     nvarchar(255) NOT NULL DEFAULT '',
    nosit     nvarchar(255) NOT NULL DEFAULT '',
    tip       nvarchar(255) NOT NULL DEFAULT '',
    otpr      nvarchar(255) NOT NULL DEFAULT '',
    Nish      nvarchar(255) NOT NULL DEFAULT '',
    Datish0   nvarchar(255) NOT NULL DEFAULT '',
    Pol       nvarchar(255) NOT NULL DEFAULT '',
    Dop5      nvarchar(255) NOT NULL DEFAULT '',
    tema      nvarchar(255) NOT NULL DEFAULT '',
    Dop6      nvarchar(255) NOT NULL DEFAULT '',
    dapo0     nvarchar(255) NOT NULL DEFAULT '',
    Dresol0   nvarchar(255) NOT NULL DEFAULT '',
    Dop4      nvarchar(255) NOT NULL DEFAULT '',
    Nashin    nvarchar(255) NOT NULL DEFAULT '',
    Nashdat0  nvarchar(255) NOT NULL DEFAULT '',
    dkk0      nvarchar(255) NOT NULL DEFAULT '',
    ktr       bit NOT NULL DEFAULT 0,
    period    decimal(18,0) NOT NULL DEFAULT 0,
    Dsnk0     nvarchar(255) NOT NULL DEFAULT '',
    Otmet     nvarchar(255) NOT NULL DEFAULT '',
    Mestonah  nvarchar(255) NOT NULL DEFAULT '',
    Dop1      nvarchar(255) NOT NULL DEFAULT '',
    Dop2      nvarchar(255) NOT NULL DEFAULT '',
    Dop3      nvarchar(255) NOT NULL DEFAULT '',
    foto2     nvarchar(255) NOT NULL DEFAULT '',
    pop1      nvarchar(255) NOT NULL DEFAULT '',
    pop2      nvarchar(255) NOT NULL DEFAULT '',
    pop3      nvarchar(255) NOT NULL DEFAULT '',
    pop4      nvarchar(255) NOT NULL DEFAULT '',
    pop5      nvarchar(255) NOT NULL DEFAULT '',
    otvall    nvarchar(1000) NULL,
    otvall1   nvarchar(1000) NULL,
    otvall2   nvarchar(1000) NULL,
    otvall3   nvarchar(1000) NULL
);

CREATE TABLE [is] (
    nomis     decimal(18,0) NOT NULL DEFAULT 0,
    org       decimal(18,0) NOT NULL DEFAULT 0,
    nmestonah nvarchar(255) NOT NULL DEFAULT '',
    blank     nvarchar(255) NOT NULL DEFAULT '',
    datt0     nvarchar(255) NOT NULL DEFAULT '',
    vxnom     nvarchar(255) NOT NULL DEFAULT '',
    dvxo0     nvarchar(255) NOT NULL DEFAULT '',
    nosit     nvarchar(255) NOT NULL DEFAULT '',
    tip       nvarchar(255) NOT NULL DEFAULT '',
    pol       nvarchar(255) NOT NULL DEFAULT '',
    nvxpol    nvarchar(255) NOT NULL DEFAULT '',
    dpol0     nvarchar(255) NOT NULL DEFAULT '',
    otprav    nvarchar(255) NOT NULL DEFAULT '',
    ispol     nvarchar(255) NOT NULL DEFAULT '',
    namdok    nvarchar(255) NOT NULL DEFAULT '',
    tema      nvarchar(255) NOT NULL DEFAULT '',
    Mestonah  nvarchar(255) NOT NULL DEFAULT '',
    dsk0      nvarchar(255) NOT NULL DEFAULT '',
    kon       bit NOT NULL DEFAULT 0,
    period    decimal(18,0) NOT NULL DEFAULT 0,
    datisp0   nvarchar(255) NOT NULL DEFAULT '',
    Dop1      nvarchar(255) NOT NULL DEFAULT '',
    Dop2      nvarchar(255) NOT NULL DEFAULT '',
    Dop3      nvarchar(255) NOT NULL DEFAULT '',
    Dop4      nvarchar(255) NOT NULL DEFAULT '',
    Dop5      nvarchar(255) NOT NULL DEFAULT '',
    Dop6      nvarchar(255) NOT NULL DEFAULT '',
    foto2     nvarchar(255) NOT NULL DEFAULT '',
    doppol1   nvarchar(255) NOT NULL DEFAULT '',
    doppol2   nvarchar(255) NOT NULL DEFAULT '',
    doppol3   nvarchar(255) NOT NULL DEFAULT '',
    doppol4   nvarchar(255) NOT NULL DEFAULT '',
    pop1      nvarchar(255) NOT NULL DEFAULT '',
    pop2      nvarchar(255) NOT NULL DEFAULT '',
    pop3      nvarchar(255) NOT NULL DEFAULT '',
    pop4      nvarchar(255) NOT NULL DEFAULT '',
    pop5      nvarchar(255) NOT NULL DEFAULT ''
);

CREATE TABLE vnu (
    nomis     decimal(18,0) NOT NULL DEFAULT 0,
    org       decimal(18,0) NOT NULL DEFAULT 0,
    nmestonah nvarchar(255) NOT NULL DEFAULT '',
    datt0     nvarchar(255) NOT NULL DEFAULT '',
    vxnom     nvarchar(255) NOT NULL DEFAULT '',
    tip       nvarchar(255) NOT NULL DEFAULT '',
    pol       nvarchar(255) NOT NULL DEFAULT '',
    otprav    nvarchar(255) NOT NULL DEFAULT '',
    ispol     nvarchar(255) NOT NULL DEFAULT '',
    dapo0     nvarchar(255) NOT NULL DEFAULT '',
    nosit     nvarchar(255) NOT NULL DEFAULT '',
    tema      nvarchar(255) NOT NULL DEFAULT '',
    Mestonah  nvarchar(255) NOT NULL DEFAULT '',
    dsk0      nvarchar(255) NOT NULL DEFAULT '',
    kon       bit NOT NULL DEFAULT 0,
    period    decimal(18,0) NOT NULL DEFAULT 0,
    datisp0   nvarchar(255) NOT NULL DEFAULT '',
    Dop1      nvarchar(255) NOT NULL DEFAULT '',
    Dop2      nvarchar(255) NOT NULL DEFAULT '',
    Dop3      nvarchar(255) NOT NULL DEFAULT '',
    Dop4      nvarchar(255) NOT NULL DEFAULT '',
    Dop5      nvarchar(255) NOT NULL DEFAULT '',
    Dop6      nvarchar(255) NOT NULL DEFAULT '',
    foto2     nvarchar(255) NOT NULL DEFAULT '',
    poluch    nvarchar(255) NOT NULL DEFAULT '',
    pop1      nvarchar(255) NOT NULL DEFAULT '',
    pop2      nvarchar(255) NOT NULL DEFAULT '',
    pop3      nvarchar(255) NOT NULL DEFAULT '',
    pop4      nvarchar(255) NOT NULL DEFAULT '',
    pop5      nvarchar(255) NOT NULL DEFAULT '',
    otvall    nvarchar(1000) NULL,
    otvall1   nvarchar(1000) NULL,
    otvall2   nvarchar(1000) NULL,
    otvall3   nvarchar(1000) NULL
);

CREATE TABLE fotvx (
    dopn  decimal(18,0) NOT NULL DEFAULT 0,
    nnreg decimal(18,0) NOT NULL DEFAULT 0,
    put   nvarchar(255) NOT NULL DEFAULT ''
);

CREATE TABLE fotis (
    dopn  decimal(18,0) NOT NULL DEFAULT 0,
    nnreg decimal(18,0) NOT NULL DEFAULT 0,
    put   nvarchar(255) NOT NULL DEFAULT ''
);

CREATE TABLE fotvnu (
    dopn  decimal(18,0) NOT NULL DEFAULT 0,
    nnreg decimal(18,0) NOT NULL DEFAULT 0,
    put   nvarchar(255) NOT NULL DEFAULT ''
);

CREATE TABLE vxpril (
    nono decimal(18,0) NOT NULL DEFAULT 0,
    nomm decimal(18,0) NOT NULL DEFAULT 0,
    pdf  nvarchar(255) NOT NULL DEFAULT ''
);

CREATE TABLE vnpril (
    nono decimal(18,0) NOT NULL DEFAULT 0,
    nomm decimal(18,0) NOT NULL DEFAULT 0,
    pdf  nvarchar(255) NOT NULL DEFAULT ''
);

CREATE TABLE avxof (
    dopn  decimal(18,0) NOT NULL DEFAULT 0,
    nnreg decimal(18,0) NOT NULL DEFAULT 0,
    foto1 nvarchar(255) NOT NULL DEFAULT ''
);

CREATE TABLE aisof (
    dopn  decimal(18,0) NOT NULL DEFAULT 0,
    nnreg decimal(18,0) NOT NULL DEFAULT 0,
    foto1 nvarchar(255) NOT NULL DEFAULT ''
);

CREATE TABLE avnof (
    dopn  decimal(18,0) NOT NULL DEFAULT 0,
    nnreg decimal(18,0) NOT NULL DEFAULT 0,
    foto1 nvarchar(255) NOT NULL DEFAULT ''
);
