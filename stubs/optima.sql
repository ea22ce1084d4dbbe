-- Stand-in for Optima's SQL Server database: the tables and columns of schema cdn that the
-- program's SQL and the Optima stand-in's filters name, two functions that let
-- convert(nvarchar(10), date, 120) run unchanged, and a small seed. Loaded by stubs/baza.sh.
DROP SCHEMA IF EXISTS cdn CASCADE;
CREATE SCHEMA cdn;
CREATE OR REPLACE FUNCTION nvarchar(integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT NULL::text';
CREATE OR REPLACE FUNCTION convert(text, timestamp, integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT to_char($2, ''YYYY-MM-DD'')';

-- The companies and the operators.
CREATE TABLE cdn.Bazy (Baz_BazID serial PRIMARY KEY, Baz_Nazwa varchar(100), Baz_NazwaBazy varchar(100));
CREATE TABLE cdn.Operatorzy (Ope_OpeID serial PRIMARY KEY, Ope_Kod varchar(20), Ope_Haslo varchar(50));

CREATE TABLE cdn.BnkRachunki (BRa_BRaID serial PRIMARY KEY, BRa_Akronim varchar(20), BRa_RachunekNr varchar(50), BRa_Typ int);
CREATE TABLE cdn.BnkRaporty (BRp_BRpID serial PRIMARY KEY, BRp_BRaID int REFERENCES cdn.BnkRachunki, BRp_DataDok timestamp, BRp_DataZam timestamp,
  BRp_NumerObcy varchar(50), BRp_Zamkniety int DEFAULT 0,
  BRp_NumerPelny varchar(50) GENERATED ALWAYS AS ('RKB/' || BRp_BRpID || '/' || date_part('year', BRp_DataDok)) STORED);
CREATE TABLE cdn.DokDefinicje (DDf_DDfID serial PRIMARY KEY, DDf_Symbol varchar(20));
CREATE TABLE cdn.Kontrahenci (Knt_KntId serial PRIMARY KEY, Knt_Kod varchar(50) UNIQUE, Knt_Nip varchar(20), Knt_Finalny int,
  Knt_Nazwa1 varchar(50), Knt_Nazwa2 varchar(50), Knt_Nazwa3 varchar(50),
  Knt_Ulica varchar(100), Knt_KodPocztowy varchar(10), Knt_Miasto varchar(50), Knt_Dodatkowe varchar(100));
-- The employees and their employment rows.
CREATE TABLE cdn.PracKod (Pra_PraId serial PRIMARY KEY, Pra_Kod varchar(50));
CREATE TABLE cdn.PracEtaty (PRE_PreId serial PRIMARY KEY, PRE_PraId int REFERENCES cdn.PracKod, PRE_Kod varchar(50), PRE_DataDo date);
-- SPL_PodmiotTyp 1: a contractor (Knt_KntId); else an employment row (PRE_PreId).
CREATE TABLE cdn.SchematPlatnosci (SPL_SPLID serial PRIMARY KEY, SPL_PodmiotID int, SPL_PodmiotTyp int, SPL_RachunekNr0 varchar(50));
-- The entries of the bank reports.
CREATE TABLE cdn.BnkZapisy (BZp_BZpID serial PRIMARY KEY, BZp_BRpID int REFERENCES cdn.BnkRaporty, BZp_BRaID int REFERENCES cdn.BnkRachunki,
  BZp_DDfID int REFERENCES cdn.DokDefinicje, BZp_DataDok timestamp, BZp_PodmiotTyp int, BZp_PodmiotID int,
  BZp_RachunekNr varchar(50), BZp_Opis text, BZp_Kierunek int, BZp_Kwota numeric(15, 2));

INSERT INTO cdn.Bazy (Baz_Nazwa, Baz_NazwaBazy) VALUES ('Firma Demo', 'optima');
INSERT INTO cdn.Operatorzy (Ope_Kod, Ope_Haslo) VALUES ('ADMIN', '');
INSERT INTO cdn.DokDefinicje (DDf_Symbol) VALUES ('KP'), ('KW');
INSERT INTO cdn.Kontrahenci (Knt_Kod, Knt_Nazwa1) VALUES ('!NIEOKREŚLONY!', 'Kontrahent nieokreślony');
INSERT INTO cdn.BnkRachunki (BRa_Akronim, BRa_RachunekNr, BRa_Typ) VALUES ('BANK', '12 1020 1026 0000 1502 0123 4567', 2);
