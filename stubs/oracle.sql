-- Stand-in for Oracle's built-ins that the page's SQL uses, on PostgreSQL: NVL, and TO_DATE keeping
-- the time of day (PostgreSQL's own to_date drops it). They live in schema public, and the database's
-- search_path puts public before pg_catalog so that this to_date wins over PostgreSQL's own.
CREATE OR REPLACE FUNCTION public.nvl(value anycompatible, fallback anycompatible) RETURNS anycompatible
    LANGUAGE sql IMMUTABLE AS 'SELECT coalesce(value, fallback)';
CREATE OR REPLACE FUNCTION public.to_date(text, text) RETURNS timestamp
    LANGUAGE sql STABLE AS 'SELECT to_timestamp($1, $2)::timestamp';
DO $$ BEGIN EXECUTE format('ALTER DATABASE %I SET search_path = public, pg_catalog', current_database()); END $$;
