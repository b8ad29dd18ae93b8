-- kglobal: the hosted asset store that the master console reads and writes through pelrito.clsJFLtoPostGIS.
-- Points go to kglobal.tblasset, lines to kglobal.tblasset_line, areas to kglobal.tblasset_area.
-- geom is kept in WGS84 lat/long (SRID 4326); json holds a record's other fields as one JSON object.
-- Apply once to the database named in the .postgisconnection file: psql -d <database> -f kglobal_schema.sql
CREATE EXTENSION IF NOT EXISTS postgis;
CREATE SCHEMA IF NOT EXISTS kglobal;

CREATE TABLE IF NOT EXISTS kglobal.tblasset (
    gid serial PRIMARY KEY,
    foid text NOT NULL,
    company text NOT NULL,
    featclass text,
    fielduser text,
    project text,
    jobname text,
    kcapdate text,
    geom geometry,
    json json,
    inspectjson json
);
CREATE TABLE IF NOT EXISTS kglobal.tblasset_line (LIKE kglobal.tblasset INCLUDING ALL);
CREATE TABLE IF NOT EXISTS kglobal.tblasset_area (LIKE kglobal.tblasset INCLUDING ALL);

-- A field of the json column as text: kglobal.jsonvalue(json,'Scheme').
CREATE OR REPLACE FUNCTION kglobal.jsonvalue(j json, k text) RETURNS text
    LANGUAGE sql IMMUTABLE AS $$ SELECT j ->> k $$;

-- Feature definitions also call it unqualified: jsonvalue(json,'item').
DO $$ BEGIN
    EXECUTE format('ALTER DATABASE %I SET search_path = "$user", public, kglobal', current_database());
END $$;
