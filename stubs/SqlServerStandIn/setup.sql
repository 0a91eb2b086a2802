-- Stand-in for SQL Server that hands everything to PostgreSQL: T-SQL spellings the application uses, as PostgreSQL shims.
CREATE SCHEMA IF NOT EXISTS dbo;
CREATE OR REPLACE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS 'SELECT COALESCE($1, $2)';
CREATE OR REPLACE FUNCTION str(numeric) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT lpad(round($1)::text, 10)';
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+' AND oprleft = 'text'::regtype AND oprright = 'text'::regtype) THEN
    CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
  END IF;
END $$;
