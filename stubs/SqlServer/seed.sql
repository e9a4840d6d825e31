-- Seed of the SQL Server stand-in, run once in a new data folder: the ERP's configuration
-- database with its companies and operators, and the two company databases.
ATTACH 'CDN_KNF_Konfiguracja.db' AS k;
CREATE TABLE k.Bazy (Baz_Nazwa TEXT, Baz_NazwaBazy TEXT);
INSERT INTO k.Bazy VALUES ('Firma Demo', 'CDN_Firma_Demo'), ('Firma Druga', 'CDN_Firma_Druga');
CREATE TABLE k.Operatorzy (Ope_Kod TEXT, Ope_Haslo TEXT);
INSERT INTO k.Operatorzy VALUES ('ADMIN', '');
ATTACH 'CDN_Firma_Demo.db' AS f;
CREATE TABLE f.Firma (Fir_Numer INTEGER, Fir_Wartosc TEXT);
INSERT INTO f.Firma VALUES (1494, '1');
CREATE TABLE f.Kontrahenci (Knt_ID INTEGER PRIMARY KEY, Knt_Kod TEXT);
INSERT INTO f.Kontrahenci (Knt_Kod) VALUES ('!NIEOKREŚLONY!'), ('ABC');
CREATE TABLE f.FormyPlatnosci (FPl_ID INTEGER PRIMARY KEY, FPl_Nazwa TEXT);
INSERT INTO f.FormyPlatnosci (FPl_Nazwa) VALUES ('gotówka'), ('przelew');
CREATE TABLE f.Kategorie (Kat_ID INTEGER PRIMARY KEY, Kat_KodOgolny TEXT, Kat_KodSzczegol TEXT, Kat_Opis TEXT, Kat_Typ INTEGER, Kat_Poziom INTEGER);
INSERT INTO f.Kategorie (Kat_KodOgolny, Kat_KodSzczegol, Kat_Opis, Kat_Typ, Kat_Poziom) VALUES ('TOWARY', 'TOWARY', '', 1, 1);
CREATE TABLE f.RejestryVat (Rej_ID INTEGER PRIMARY KEY, Rej_PodID INTEGER, Rej_JPK_FA INTEGER, Rej_Dokument TEXT, Rej_Typ INTEGER, Rej_Rejestr TEXT,
  Rej_DataZap TEXT, Rej_DataOpe TEXT, Rej_DataWys TEXT, Rej_FPlID INTEGER, Rej_Termin TEXT, Rej_Korekta INTEGER, Rej_KorektaDo TEXT);
CREATE TABLE f.RejestryVatElementy (Ele_ID INTEGER PRIMARY KEY, Ele_RejID INTEGER, Ele_Stawka REAL, Ele_Flaga INTEGER, Ele_Odliczenia INTEGER,
  Ele_Netto REAL, Ele_VAT REAL, Ele_KatID INTEGER);
VACUUM f INTO 'CDN_Firma_Druga.db';
