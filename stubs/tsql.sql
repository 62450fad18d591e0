-- Stand-in for SQL Server: the T-SQL types, functions and operator that PostgreSQL lacks (loaded by start.sh).
CREATE DOMAIN datetime AS timestamp(3);
CREATE DOMAIN image AS bytea;
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
CREATE FUNCTION len(text) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT length(rtrim($1)) $$;
CREATE FUNCTION replicate(text, int) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $2 >= 0 THEN repeat($1, $2) END $$;
-- STR(number, length, decimals): right-aligned; fewer decimals where they don't fit, asterisks where nothing does.
CREATE FUNCTION str(numeric, int DEFAULT 10, int DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT coalesce((SELECT lpad(round($1, d)::text, $2) FROM generate_series($3, 0, -1) d
                   WHERE length(round($1, d)::text) <= $2 ORDER BY d DESC LIMIT 1), repeat('*', $2)) $$;
