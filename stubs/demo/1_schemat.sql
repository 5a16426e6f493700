-- Stands in for the ERP company database: only the CDN tables and columns that the program and
-- the ERP stand-in (stubs/ERP) name. Plain PostgreSQL; the names are written as the code spells them.
SET client_encoding = 'UTF8';
CREATE SCHEMA IF NOT EXISTS cdn;

-- Company bank accounts; Dodaj_Raporty matches BRa_RachunekNr without '-' and ' '.
CREATE TABLE cdn.BnkRachunki (
  BRa_BRaID serial PRIMARY KEY,
  BRa_Akronim varchar(20) NOT NULL,
  BRa_RachunekNr varchar(50) NOT NULL);

-- Cash/bank reports, one per imported statement.
CREATE TABLE cdn.BnkRaporty (
  BRp_BRpID serial PRIMARY KEY,
  BRp_BRaID integer NOT NULL REFERENCES cdn.BnkRachunki,
  BRp_NumerNr integer NOT NULL,
  BRp_NumerPelny varchar(50) NOT NULL,
  BRp_NumerObcy varchar(50) NOT NULL DEFAULT '',
  BRp_DataOtw timestamp NOT NULL,
  BRp_DataZam timestamp NOT NULL,
  BRp_Zamkniety integer NOT NULL DEFAULT 0);

-- Document definitions (BP receipt, BW payment).
CREATE TABLE cdn.DokDefinicje (
  DDf_DDfID serial PRIMARY KEY,
  DDf_Symbol varchar(10) NOT NULL,
  DDf_Nazwa varchar(50) NOT NULL DEFAULT '');

-- Parties: customers (type 1), banks (2), employees (3, by PRE_PreId), offices (5).
CREATE TABLE cdn.Kontrahenci (
  Knt_KntID serial PRIMARY KEY,
  Knt_Kod varchar(20) NOT NULL,
  Knt_Nazwa1 varchar(100) NOT NULL DEFAULT '');

CREATE TABLE cdn.BnkNazwy (
  BNa_BNaId serial PRIMARY KEY,
  BNa_Akronim varchar(20) NOT NULL);

CREATE TABLE cdn.Urzedy (
  Urz_UrzId serial PRIMARY KEY,
  Urz_Akronim varchar(20) NOT NULL);

CREATE TABLE cdn.Pracownicy (
  Pra_PraId serial PRIMARY KEY,
  Pra_Kod varchar(20) NOT NULL);

-- Employment history; the current employment runs to 2999-12-31.
CREATE TABLE cdn.PracEtaty (
  PRE_PreId serial PRIMARY KEY,
  PRE_PraId integer NOT NULL REFERENCES cdn.Pracownicy,
  PRE_Kod varchar(20) NOT NULL,
  PRE_Nazwisko varchar(50) NOT NULL,
  PRE_Imie1 varchar(30) NOT NULL,
  PRE_DataOd timestamp NOT NULL,
  PRE_DataDo timestamp NOT NULL);

-- Parties' bank accounts; SPL_RachunekNr0 holds the digits only.
CREATE TABLE cdn.SchematPlatnosci (
  SPL_SplId serial PRIMARY KEY,
  SPL_PodmiotTyp integer NOT NULL,
  SPL_PodmiotID integer NOT NULL,
  SPL_RachunekNr varchar(50) NOT NULL DEFAULT '',
  SPL_RachunekNr0 varchar(50) NOT NULL DEFAULT '');

-- Bank events (payments due) of the documents DokumentTyp/DokumentID. Kierunek 1 receipt,
-- -1 payment. Rozliczono 1 unsettled, 2 settled.
CREATE TABLE cdn.BnkZdarzenia (
  BZd_BZdID serial PRIMARY KEY,
  BZd_DokumentTyp integer NOT NULL,
  BZd_DokumentID integer NOT NULL,
  BZd_NumerPelny varchar(50) NOT NULL,
  BZd_NumerObcy varchar(50) NOT NULL DEFAULT '',
  BZd_DataDok timestamp NOT NULL,
  BZd_Termin timestamp NOT NULL,
  BZd_Kierunek integer NOT NULL,
  BZd_Kwota numeric(15,2) NOT NULL,
  BZd_KwotaRoz numeric(15,2) NOT NULL DEFAULT 0,
  BZd_Waluta varchar(3) NOT NULL DEFAULT '',
  BZd_PodmiotTyp integer NOT NULL,
  BZd_PodmiotID integer NOT NULL,
  BZd_Opis text NOT NULL DEFAULT '',
  BZd_Rozliczono integer NOT NULL DEFAULT 1,
  BZd_Rozliczono2 integer NOT NULL DEFAULT 1,
  BZd_Stan integer NOT NULL DEFAULT 1,
  BZd_ElixirO1 varchar(35) NOT NULL DEFAULT '',
  BZd_ElixirO2 varchar(35) NOT NULL DEFAULT '',
  BZd_ElixirO3 varchar(35) NOT NULL DEFAULT '',
  BZd_ElixirO4 varchar(35) NOT NULL DEFAULT '');

-- Records of the reports; BZp_ImportRowId links a record to its statement line.
CREATE TABLE cdn.BnkZapisy (
  BZp_BZpID serial PRIMARY KEY,
  BZp_BRpID integer NOT NULL REFERENCES cdn.BnkRaporty,
  BZp_BRaID integer NOT NULL REFERENCES cdn.BnkRachunki,
  BZp_DDfID integer NOT NULL REFERENCES cdn.DokDefinicje,
  BZp_NumerNr integer NOT NULL,
  BZp_NumerPelny varchar(50) NOT NULL,
  BZp_DataDok timestamp NOT NULL,
  BZp_Kierunek integer NOT NULL,
  BZp_Kwota numeric(15,2) NOT NULL,
  BZp_KwotaRoz numeric(15,2) NOT NULL DEFAULT 0,
  BZp_PodmiotTyp integer NOT NULL,
  BZp_PodmiotID integer NOT NULL,
  BZp_RachunekNr varchar(50) NOT NULL DEFAULT '',
  BZp_IBAN integer NOT NULL DEFAULT 1,
  BZp_Opis text NOT NULL DEFAULT '',
  BZp_ImportRowId varchar(50));

-- Settlements of a record with an event.
CREATE TABLE cdn.BnkRozRelacje (
  BRR_BRRID serial PRIMARY KEY,
  BRR_BZpID integer NOT NULL REFERENCES cdn.BnkZapisy,
  BRR_BZdID integer NOT NULL REFERENCES cdn.BnkZdarzenia,
  BRR_Kwota numeric(15,2) NOT NULL,
  BRR_Typ integer NOT NULL);

-- Documents to settle: here the bank events (TypDokumentuKB 1).
CREATE VIEW cdn.DokumentyKBView AS SELECT
  1 AS DKB_TypDokumentuKB, BZd_BZdID AS DKB_DKBID,
  BZd_DokumentTyp AS DKB_DokumentTyp, BZd_DokumentID AS DKB_DokumentID,
  BZd_NumerPelny AS DKB_NumerPelny, BZd_NumerObcy AS DKB_Numer,
  BZd_DataDok AS DKB_DataDok, BZd_Termin AS DKB_Termin, BZd_Kierunek AS DKB_Kierunek,
  BZd_Kwota AS DKB_Kwota, BZd_KwotaRoz AS DKB_KwotaRoz,
  BZd_Waluta AS DKB_Waluta, BZd_Waluta AS DKB_WalutaDok,
  BZd_PodmiotTyp AS DKB_PodmiotTyp, BZd_PodmiotID AS DKB_PodmiotId, BZd_Opis AS DKB_Opis,
  BZd_Rozliczono AS DKB_Rozliczono, BZd_Rozliczono2 AS DKB_Rozliczono2, BZd_Stan AS DKB_Stan
  FROM cdn.BnkZdarzenia;
