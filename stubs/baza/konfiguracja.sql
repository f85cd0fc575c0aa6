-- Stands in for Optima's configuration database (CDN_KNF_Konfiguracja on SQL Server): the list
-- of companies, each with the name shown to the user and the name of its own database.
SET client_encoding = 'UTF8';

CREATE SCHEMA cdn;

CREATE TABLE cdn.bazy (
    baz_bazid     serial PRIMARY KEY,
    baz_nazwa     text NOT NULL UNIQUE,   -- company name shown to the user
    baz_nazwabazy text NOT NULL           -- the company's database
);

INSERT INTO cdn.bazy (baz_nazwa, baz_nazwabazy) VALUES ('DEMO', 'cdn_firma_demo');
