-- Stand-in for an Optima company database (schema cdn) with the seed data of the company DEMO.
-- Columns are named as stubs/Optima/Optima.vb stores its objects; generated columns give the
-- names that the program's filters and SQL use.
CREATE SCHEMA cdn;

CREATE TABLE cdn.Kontrahenci (Knt_KntID serial PRIMARY KEY, Knt_Akronim text NOT NULL UNIQUE,
  Knt_Nazwa1 text, Knt_Nazwa2 text, Knt_Nazwa3 text, Knt_Telefon text, Knt_Email text,
  Knt_Export int DEFAULT 0, Knt_Finalny int DEFAULT 0,
  Knt_AdresUlica text, Knt_AdresNrDomu text, Knt_AdresNrLokalu text, Knt_AdresKodPocztowy text,
  Knt_AdresKodPocztowyZKreska text, Knt_AdresMiasto text, Knt_AdresKraj text, Knt_AdresDodatkowe text,
  Knt_NumerNIPNIPKraj text DEFAULT '', Knt_NumerNIPNipE text DEFAULT '',
  Knt_Kod text GENERATED ALWAYS AS (Knt_Akronim) STORED,
  Knt_Nip text GENERATED ALWAYS AS (Knt_NumerNIPNipE) STORED,
  Knt_NipPelny text GENERATED ALWAYS AS (Knt_NumerNIPNIPKraj || Knt_NumerNIPNipE) STORED);

CREATE TABLE cdn.Banki (BNa_BNaID serial PRIMARY KEY, BNa_Akronim text);
CREATE TABLE cdn.SchematyPlatnosci (SPL_SPLID serial PRIMARY KEY, SPL_KntID int, SPL_RachunekNr text, SPL_BankID int,
  SPL_RachunekNr0 text GENERATED ALWAYS AS (SPL_RachunekNr) STORED);
CREATE TABLE cdn.DokDefinicje (DDf_DDfID serial PRIMARY KEY, DDf_Symbol text, DDf_Nieaktywna int DEFAULT 0);
CREATE TABLE cdn.FormyPlatnosci (FPl_FPlID serial PRIMARY KEY, FPl_Nazwa text, FPl_NieAktywny int DEFAULT 0);
CREATE TABLE cdn.Waluty (WNa_WNaID serial PRIMARY KEY, WNa_Symbol text, WNa_Nieaktualizowana int DEFAULT 0);
CREATE TABLE cdn.Kategorie (Kat_KatID serial PRIMARY KEY, Kat_Kod text);
CREATE TABLE cdn.DefAtrybuty (DeA_DeAID serial PRIMARY KEY, DeA_Kod text, DeA_Typ int);
CREATE TABLE cdn.Towary (Twr_TwrID serial PRIMARY KEY, Twr_Kod text UNIQUE, Twr_Nazwa text, Twr_EAN text,
  Twr_Stawka float8, Twr_Flaga int, Twr_JM text);
CREATE TABLE cdn.TwrStawkiVAT (TwV_TwVID serial PRIMARY KEY, TwV_TwrID int REFERENCES cdn.Towary,
  TwV_KodKraju text, TwV_Stawka float8, TwV_Flaga int);

CREATE TABLE cdn.TraNag (TrN_TrNID serial PRIMARY KEY, TrN_Rodzaj int, TrN_TypDokumentu int,
  TrN_NumerObcy text, TrN_NumerPelny text, TrN_DataSprzedazy timestamp, TrN_DataDok timestamp,
  TrN_DataWys timestamp, TrN_Bufor int, TrN_Export int, TrN_RozliczamPodatekWOSS int, TrN_TypNB int,
  TrN_eSklepZrodlo int, TrN_Uwagi text, TrN_WalutaID int, TrN_FormaPlatnosciID int,
  TrN_NumeratorDefinicjaDokumentuID int, TrN_PodmiotID int, TrN_OdbiorcaID int,
  TrN_PodNazwa1 text, TrN_PodNazwa2 text, TrN_PodNazwa3 text, TrN_PodNipKraj text,
  TrN_PodAdresUlica text, TrN_PodAdresNrDomu text, TrN_PodAdresNrLokalu text, TrN_PodAdresKodPocztowy text,
  TrN_PodAdresKodPocztowyZKreska text, TrN_PodAdresMiasto text, TrN_PodAdresKraj text, TrN_PodAdresDodatkowe text,
  TrN_PodNumerNIPNIPKraj text, TrN_PodNumerNIPNipE text,
  TrN_OdbNazwa1 text, TrN_OdbNazwa2 text, TrN_OdbNazwa3 text, TrN_OdbNipKraj text, TrN_OdbNipE text,
  TrN_OdbTelefon text, TrN_OdbEmail text,
  TrN_OdbAdresUlica text, TrN_OdbAdresNrDomu text, TrN_OdbAdresNrLokalu text, TrN_OdbAdresKodPocztowy text,
  TrN_OdbAdresKodPocztowyZKreska text, TrN_OdbAdresMiasto text, TrN_OdbAdresKraj text, TrN_OdbAdresDodatkowe text,
  TrN_NumerString text GENERATED ALWAYS AS (TrN_NumerPelny) STORED);

CREATE TABLE cdn.TraElem (TrE_TrEID serial PRIMARY KEY, TrE_TrNID int REFERENCES cdn.TraNag, TrE_Lp int,
  TrE_TowarID int REFERENCES cdn.Towary, TrE_IloscJM float8, TrE_Stawka float8, TrE_Flaga int, TrE_JM text,
  TrE_Cena0 float8, TrE_Cena0WD float8, TrE_Rabat float8, TrE_CenaT float8, TrE_CenaWWD float8,
  TrE_TowarNazwa text, TrE_TowarOpis text, TrE_KategoriaID int, TrE_KategoriaOpis text);

CREATE TABLE cdn.DokAtrybuty (DAt_DAtID serial PRIMARY KEY, DAt_TrNID int, DAt_TrEID int, DAt_KntID int,
  DAt_DeAID int, DAt_Kod text, DAt_Wartosc text,
  DAt_WartoscTxt text GENERATED ALWAYS AS (DAt_Wartosc) STORED);

INSERT INTO cdn.Kontrahenci (Knt_Akronim, Knt_Nazwa1, Knt_Finalny, Knt_AdresKraj) VALUES
  ('!NIEOKREŚLONY!', 'Klient nieokreślony', 1, 'PL');
INSERT INTO cdn.Kontrahenci (Knt_Akronim, Knt_Nazwa1, Knt_AdresUlica, Knt_AdresNrDomu, Knt_AdresKodPocztowyZKreska,
  Knt_AdresMiasto, Knt_AdresKraj, Knt_NumerNIPNIPKraj, Knt_NumerNIPNipE) VALUES
  ('ABC', 'Firma ABC Sp. z o.o.', 'Marszałkowska', '10', '00-001', 'Warszawa', 'PL', 'PL', '5261040828');
INSERT INTO cdn.DokDefinicje (DDf_Symbol, DDf_Nieaktywna) VALUES ('RO', 0), ('ROX', 1);
INSERT INTO cdn.FormyPlatnosci (FPl_Nazwa) VALUES ('przelew'), ('karta'), ('pobranie'), ('gotówka');
INSERT INTO cdn.Waluty (WNa_Symbol) VALUES ('PLN'), ('EUR');
INSERT INTO cdn.DefAtrybuty (DeA_Kod, DeA_Typ) VALUES ('Aplikacja', 2);
-- Flags: 1 zwolniony (ZW), 2 stawka z numeru, 3 nie podlega (NP).
INSERT INTO cdn.Towary (Twr_Kod, Twr_Nazwa, Twr_EAN, Twr_Stawka, Twr_Flaga, Twr_JM) VALUES
  ('KUBEK-01', 'Kubek ceramiczny', '5901234560011', 23, 2, 'szt'),
  ('HERBATA-02', 'Herbata liściasta', '5901234560028', 8, 2, 'kg'),
  ('KSIAZKA-03', 'Książka kucharska', '5901234560035', 5, 2, 'szt'),
  ('NASIONA-04', 'Nasiona rzodkiewki', '5901234560042', 0, 2, 'op'),
  ('USLUGA-05', 'Usługa projektowa', '5901234560059', 0, 3, 'szt'),
  ('KURS-06', 'Kurs szkoleniowy', '5901234560066', 0, 1, 'szt'),
  ('SOK-07', 'Sok jabłkowy', '5907777000071', 23, 2, 'szt'),
  ('Kurier', 'Dostawa kurierem', NULL, 23, 2, 'usł');
INSERT INTO cdn.TwrStawkiVAT (TwV_TwrID, TwV_KodKraju, TwV_Stawka, TwV_Flaga)
  SELECT Twr_TwrID, 'DE', CASE Twr_Kod WHEN 'SOK-07' THEN 7 ELSE 19 END, 2 FROM cdn.Towary
  WHERE Twr_Kod IN ('KUBEK-01', 'SOK-07', 'Kurier');
