-- Stand-in for the host program's PostgreSQL database (PRIRATIA Audit Manager), which no package
-- serves: the roles, the accounts and dossiers in public, and two audit dossiers (schemas
-- audit_<code>) holding only the template sections that evnovia reads and writes.
-- Load it as a superuser: runuser -u postgres -- psql -q -v ON_ERROR_STOP=1 < stubs/priratia_db.sql
-- It drops and recreates the database "priratia", so it also resets the sample data.

SET client_min_messages = warning;
DO $$
BEGIN
    IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'priratia') THEN
        CREATE ROLE priratia LOGIN PASSWORD 'priratia';
    END IF;
    IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'priratia_admins') THEN
        CREATE ROLE priratia_admins;
    END IF;
END $$;
GRANT priratia_admins TO priratia;

DROP DATABASE IF EXISTS priratia WITH (FORCE);
CREATE DATABASE priratia OWNER priratia;
\connect priratia
SET ROLE priratia;

-- Accounts: password is the lower-case MD5 hex of the password text.
CREATE TABLE public.groups (id integer PRIMARY KEY, txt text);
CREATE TABLE public.users (id integer PRIMARY KEY, username text UNIQUE NOT NULL, fullname text,
                           password text, usergroup integer REFERENCES public.groups (id));
CREATE TABLE public.files (code text PRIMARY KEY, filename text, manager integer);

INSERT INTO public.groups VALUES (1, 'admin'), (2, 'auditori');
INSERT INTO public.users VALUES
    (1, 'admin', 'Administrator PRIRATIA', md5('admin123'), 1),
    (2, 'manager', 'Maria Manager', md5('manager123'), 2),
    (3, 'auditor', 'Andrei Auditor', md5('auditor123'), 2),
    (4, 'nou', 'Utilizator Nou', NULL, 2);
INSERT INTO public.files VALUES
    ('A1', 'Dosar audit 2025 - Firma Exemplu SRL', 2),
    ('B2', 'Dosar audit 2025 - Alta Firma SA', NULL),
    ('MODEL', '[DOSAR MODEL] Sablon dosar de audit', NULL);

-- One dossier schema: structure, privileges, operationlog and the template sections.
CREATE FUNCTION pg_temp.dosar(schema text, cu_jurnale boolean) RETURNS void LANGUAGE plpgsql AS $f$
BEGIN
    EXECUTE format('CREATE SCHEMA %I', schema);
    EXECUTE format('CREATE TABLE %I.structure (id serial PRIMARY KEY, sectioncode text, sectionname text,
        sectiontype integer, parent integer, createdby text, flexible boolean DEFAULT true,
        subsections boolean DEFAULT true, threshold numeric(18,2), samplesize integer DEFAULT 0,
        referencepath integer DEFAULT 0, added timestamp DEFAULT now(), modified timestamp DEFAULT now(),
        display integer DEFAULT 0, completedpercentage integer DEFAULT 0, truemodified timestamp DEFAULT now())', schema);
    EXECUTE format('CREATE TABLE %I.privileges (id serial PRIMARY KEY, userid integer, sectionid integer, "full" boolean)', schema);
    EXECUTE format('CREATE TABLE %I.operationlog (id serial PRIMARY KEY, operationtype integer, operation text, username text)', schema);
    EXECUTE format($s$INSERT INTO %I.structure (id, sectioncode, sectionname, sectiontype, parent, createdby, display) VALUES
        (1, 'U.BAL.DT', 'Balante - date si teste', 1, 0, 'Administrator', 1),
        (2, 'BAL.AN.CURENT', 'Balanta an curent', 6, 1, 'Administrator', 1),
        (3, 'U.RJ.DT', 'Registru jurnal - date si teste', 1, 0, 'Administrator', 2),
        (4, 'RJ', 'Registru jurnal', 6, 3, 'Administrator', 1),
        (5, 'H.DT', 'Debitori - date si teste', 1, 0, 'Administrator', 3),
        (6, 'J.DT', 'Furnizori - date si teste', 1, 0, 'Administrator', 4),
        (7, 'N.DT', 'Vanzari - date si teste', 1, 0, 'Administrator', 5),
        (8, 'O.DT', 'Achizitii - date si teste', 1, 0, 'Administrator', 6),
        (9, 'I.DT', 'Trezorerie - date si teste', 1, 0, 'Administrator', 7),
        (10, 'K', 'Taxe', 1, 0, 'Administrator', 8),
        (11, 'B.5.1', 'Pragul de semnificatie', 6, 0, 'Administrator', 9)$s$, schema);
    EXECUTE format('SELECT setval(%L, 11)', schema || '.structure_id_seq');
    EXECUTE format('CREATE TABLE %I.tbl_2 (id serial PRIMARY KEY, "RefName" integer, specialdata bigint DEFAULT 0)', schema);
    EXECUTE format('CREATE TABLE %I.tbl_4 (id serial PRIMARY KEY, "RefName" integer, specialdata bigint DEFAULT 0)', schema);
    EXECUTE format('CREATE TABLE %I.tbl_11 (id serial PRIMARY KEY, "RefName" integer, specialdata bigint DEFAULT 0,
        "Nr" integer, "Indicator" text, "An_curent" numeric(18,2))', schema);
    EXECUTE format($s$INSERT INTO %I.tbl_11 ("Nr", "Indicator") VALUES
        (10, 'Active totale'), (20, 'Cifra de afaceri'), (30, 'Profit inainte de impozitare')$s$, schema);
    -- The sales and purchase journal sheets into which the dossier commands copy the SAF-T invoices.
    IF cu_jurnale THEN
        EXECUTE format($s$INSERT INTO %I.structure (id, sectioncode, sectionname, sectiontype, parent, createdby, display) VALUES
            (12, 'N.JV', 'Jurnal de vanzari', 6, 7, 'Administrator', 1),
            (13, 'O.JC', 'Jurnal de cumparari', 6, 8, 'Administrator', 1)$s$, schema);
        EXECUTE format('SELECT setval(%L, 13)', schema || '.structure_id_seq');
        EXECUTE format('CREATE TABLE %I.tbl_12 (id serial PRIMARY KEY, "RefName" integer, specialdata bigint DEFAULT 0, "DATA" date,
            "NR" text, "CLIENT" text, "CUI" text, "BAZA" numeric(18,2), "TVA" numeric(18,2), "TOTAL" numeric(18,2))', schema);
        EXECUTE format('CREATE TABLE %I.tbl_13 (id serial PRIMARY KEY, "RefName" integer, specialdata bigint DEFAULT 0, "DATA" date,
            "NR" text, "FURNIZOR" text, "CUI" text, "BAZA" numeric(18,2), "TVA" numeric(18,2), "TOTAL" numeric(18,2))', schema);
    END IF;
END $f$;

-- B2 has no journal sheets, so its dossier commands skip the take-over.
DO $$ BEGIN PERFORM pg_temp.dosar('audit_a1', true); PERFORM pg_temp.dosar('audit_b2', false); END $$;

-- The auditor may write the balances, the journal, customers and suppliers of A1, nothing else.
INSERT INTO audit_a1.privileges (userid, sectionid, "full") VALUES (3, 1, true), (3, 3, true), (3, 5, true), (3, 6, true);
