-- Stand-in for Oracle, the database the page's SQL is written for: PostgreSQL plays it, and these
-- two functions give it the NVL and TO_DATE that the given SQL calls. They live in schema public, and
-- the connection's search path (public, pg_catalog) puts them before pg_catalog's own to_date.
CREATE OR REPLACE FUNCTION public.nvl(anyelement, anyelement) RETURNS anyelement
    LANGUAGE sql IMMUTABLE AS 'SELECT COALESCE($1, $2)';

-- Oracle's DATE keeps the time of day, so this returns a timestamp.
CREATE OR REPLACE FUNCTION public.to_date(text, text) RETURNS timestamp
    LANGUAGE sql STABLE AS 'SELECT to_timestamp($1, $2)::timestamp';
