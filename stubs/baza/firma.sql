-- Stands in for one Optima company database (schema CDN on SQL Server): the tables that the
-- stand-in COM API and the program's own queries read and write, and a little seed data.
-- Identifiers are unquoted, so the program's CDN.OkresyObrach / OOb_OObID fold to lower case.
SET client_encoding = 'UTF8';

CREATE SCHEMA cdn;

-- SQL Server's FORMAT(date, '.NET format'), as the program's query calls it:
-- format(OOb_DataOtw,'yyyy-MM-dd') gives '2026-01-01'.
CREATE FUNCTION public.format(d date, f text) RETURNS text
    LANGUAGE sql IMMUTABLE
    AS $$ SELECT to_char(d, replace(replace(f, 'yyyy', 'YYYY'), 'dd', 'DD')) $$;

-- Company settings by number; row 2177 '1': counterparties without a NIP are created, numbered
-- automatically.
CREATE TABLE cdn.firma (
    fir_numer   integer PRIMARY KEY,
    fir_wartosc text
);

-- Accounting periods (fiscal years).
CREATE TABLE cdn.okresyobrach (
    oob_oobid        serial PRIMARY KEY,
    oob_symbol       text NOT NULL,
    oob_dataotw      date NOT NULL,
    oob_datakoncowa  date NOT NULL
);

-- Chart of accounts, one per period.
CREATE TABLE cdn.konta (
    acc_accid  serial PRIMARY KEY,
    acc_oobid  integer NOT NULL REFERENCES cdn.okresyobrach,
    acc_numer  text NOT NULL,
    acc_nazwa  text,
    UNIQUE (acc_oobid, acc_numer)
);

-- Currencies with their rate: system amount = amount * wna_kursm / wna_kursl.
CREATE TABLE cdn.waluty (
    wna_walutaid serial PRIMARY KEY,
    wna_symbol   text NOT NULL UNIQUE,
    wna_nazwa    text,
    wna_kursl    numeric(15,4) NOT NULL DEFAULT 1,
    wna_kursm    numeric(15,4) NOT NULL DEFAULT 1
);

-- Types of exchange rate.
CREATE TABLE cdn.typykursowwalut (
    wku_wkuid integer PRIMARY KEY,
    wku_nazwa text NOT NULL
);

-- Payment forms.
CREATE TABLE cdn.formyplatnosci (
    fpl_fplid  serial PRIMARY KEY,
    fpl_nazwa  text NOT NULL UNIQUE,
    fpl_termin integer NOT NULL DEFAULT 0   -- days to the due date
);

-- Categories.
CREATE TABLE cdn.kategorie (
    kat_katid       serial PRIMARY KEY,
    kat_kodogolny   text,
    kat_kodszczegol text NOT NULL,
    kat_opis        text
);

-- Counterparties. knt_nip is the number without country, knt_nipkraj its country ('' for
-- Poland), knt_nipe the NIP as entered; knt_nippelny is the two joined.
CREATE TABLE cdn.kontrahenci (
    knt_kntid        serial PRIMARY KEY,
    knt_kod          text NOT NULL UNIQUE,   -- acronym
    knt_gln          text,
    knt_nip          text,
    knt_nipkraj      text,
    knt_nipe         text,
    knt_nippelny     text GENERATED ALWAYS AS (coalesce(knt_nipkraj, '') || coalesce(knt_nip, '')) STORED,
    knt_nazwa1       text,
    knt_nazwa2       text,
    knt_nazwa3       text,
    knt_ulica        text,
    knt_kodpocztowy  text,
    knt_miasto       text,
    knt_kraj         text,
    knt_adresdodatkowe text,
    knt_export       integer NOT NULL DEFAULT 0,
    knt_finalny      integer NOT NULL DEFAULT 0,
    knt_kontoodb     text,
    knt_kontodost    text,
    knt_waluta       text
);

-- A counterparty needs an acronym. With automatic numbering on (setting 2177 = '1')
-- one saved without an acronym gets its number as acronym; otherwise it is refused.
CREATE FUNCTION cdn.knt_numeruj() RETURNS trigger
    LANGUAGE plpgsql
    AS $$
BEGIN
    IF coalesce(NEW.knt_kod, '') = '' THEN
        IF (SELECT fir_wartosc FROM cdn.firma WHERE fir_numer = 2177) = '1' THEN
            NEW.knt_kod := NEW.knt_kntid::text;
        ELSE
            RAISE EXCEPTION 'Akronim kontrahenta nie może być pusty.';
        END IF;
    END IF;
    RETURN NEW;
END $$;

CREATE TRIGGER knt_numeruj BEFORE INSERT ON cdn.kontrahenci
    FOR EACH ROW EXECUTE FUNCTION cdn.knt_numeruj();

-- VAT register entries (van_typ 1 purchase, 2 sales). The counterparty's acronym, names,
-- address and NIP country are copied onto the entry when it is assigned.
CREATE TABLE cdn.vatnag (
    van_vanid                    serial PRIMARY KEY,
    van_rejestr                  text,
    van_typ                      integer,
    van_dokument                 text,
    van_datazap                  date,
    van_dataope                  date,
    van_datawys                  date,
    van_dataobowiazkupodatkowego date,
    van_dataprawaodliczenia      date,
    van_termin                   date,
    van_podmiotid                integer REFERENCES cdn.kontrahenci,
    van_kntkod                   text,
    van_kntnazwa1                text,
    van_kntnazwa2                text,
    van_kntnazwa3                text,
    van_kntulica                 text,
    van_kntkodpocztowy           text,
    van_kntmiasto                text,
    van_kntkraj                  text,
    van_kntadresdodatkowe        text,
    van_nipe                     text,
    van_nipkraj                  text,
    van_kodkrajuoss              text,
    van_export                   integer,
    van_jpk_fa                   integer,
    van_korekta                  integer,
    van_korektado                text,
    van_nrksef                   text,
    van_ksefdataprzyjecia        timestamp,
    van_waluta                   text,
    van_walutadovat              text,
    van_kursl                    numeric(15,4),
    van_kursm                    numeric(15,4),
    van_fplid                    integer REFERENCES cdn.formyplatnosci
);

-- Elements (rate lines) of a VAT entry. vat_flaga: 1 exempt, 2 taxed, 4 not subject.
CREATE TABLE cdn.vattab (
    vat_vatid          serial PRIMARY KEY,
    vat_vanid          integer NOT NULL REFERENCES cdn.vatnag ON DELETE CASCADE,
    vat_lp             integer NOT NULL,
    vat_stawka         numeric(5,2),
    vat_flaga          integer,
    vat_odliczenia     integer,
    vat_netto          numeric(15,2),
    vat_vat            numeric(15,2),
    vat_brutto         numeric(15,2),
    vat_nettosys       numeric(15,2),
    vat_vatsys         numeric(15,2),
    vat_nettosysdovat  numeric(15,2),
    vat_vatsysdovat    numeric(15,2),
    vat_katid          integer REFERENCES cdn.kategorie,
    vat_katopis        text
);

-- Extra amounts of a VAT entry, each credited to an account.
CREATE TABLE cdn.kwotydod (
    kdo_kdoid      serial PRIMARY KEY,
    kdo_vanid      integer NOT NULL REFERENCES cdn.vatnag ON DELETE CASCADE,
    kdo_lp         integer NOT NULL,
    kdo_kontomaid  integer REFERENCES cdn.konta,
    kdo_kontoma    text,
    kdo_opis       text,
    kdo_kwota      numeric(15,2)
);

-- JPK_V7 codes (GTU, procedures) of a VAT entry.
CREATE TABLE cdn.vatjpk (
    vjp_vanid integer NOT NULL REFERENCES cdn.vatnag ON DELETE CASCADE,
    vjp_kod   text NOT NULL,
    PRIMARY KEY (vjp_vanid, vjp_kod)
);

-- Seed data.
INSERT INTO cdn.firma (fir_numer, fir_wartosc) VALUES (2177, '0');

-- The previous, the current and the next year.
INSERT INTO cdn.okresyobrach (oob_symbol, oob_dataotw, oob_datakoncowa)
SELECT r::text, make_date(r, 1, 1), make_date(r, 12, 31)
FROM generate_series(extract(year FROM current_date)::int - 1, extract(year FROM current_date)::int + 1) AS r
ORDER BY r;

INSERT INTO cdn.konta (acc_oobid, acc_numer, acc_nazwa)
SELECT o.oob_oobid, k.numer, k.nazwa
FROM cdn.okresyobrach o
CROSS JOIN (VALUES ('201', 'Rozrachunki z odbiorcami'),
                   ('202', 'Rozrachunki z dostawcami'),
                   ('221', 'Rozrachunki z tytułu VAT'),
                   ('700', 'Przychody ze sprzedaży')) AS k (numer, nazwa)
ORDER BY o.oob_oobid, k.numer;

INSERT INTO cdn.waluty (wna_symbol, wna_nazwa, wna_kursl, wna_kursm) VALUES
    ('PLN', 'złoty polski', 1, 1),
    ('EUR', 'euro', 1, 4.30);

INSERT INTO cdn.typykursowwalut (wku_wkuid, wku_nazwa) VALUES (1, 'Kurs średni NBP');

INSERT INTO cdn.formyplatnosci (fpl_nazwa, fpl_termin) VALUES
    ('przelew', 14),
    ('gotówka', 0);

INSERT INTO cdn.kategorie (kat_kodogolny, kat_kodszczegol, kat_opis) VALUES
    ('SPRZEDAŻ', 'TOWARY', 'Sprzedaż towarów'),
    ('SPRZEDAŻ', 'USŁUGI', 'Sprzedaż usług'),
    ('ZAKUPY', 'MATERIAŁY', 'Zakup materiałów');

INSERT INTO cdn.kontrahenci (knt_kod, knt_nip, knt_nipkraj, knt_nipe, knt_nazwa1, knt_ulica, knt_kodpocztowy, knt_miasto, knt_kraj, knt_export, knt_finalny, knt_waluta) VALUES
    ('!NIEOKREŚLONY!', '', '', '', 'Kontrahent nieokreślony', '', '', '', 'Polska', 0, 1, 'PLN'),
    ('!NIEOKREŚLONY!_EUR', '', '', '', 'Kontrahent nieokreślony (EUR)', '', '', '', '', 0, 1, 'EUR'),
    ('PRZYKŁADOWA', '5261040828', '', '526-104-08-28', 'Przykładowa Spółka z o.o.', 'ul. Polna 1', '00-950', 'Warszawa', 'Polska', 0, 0, 'PLN'),
    ('BEISPIEL', '123456789', 'DE', '123456789', 'Beispiel GmbH', 'Hauptstraße 5', '10115', 'Berlin', 'Niemcy', 3, 0, 'EUR');
