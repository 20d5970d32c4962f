-- Stand-in for SQL Server for this project's runs and tests: the T-SQL names that the schema and
-- the code use, defined on PostgreSQL so that they run there unchanged.

-- Type names of the schema. (bit is PostgreSQL's bit(1): it takes 0/1 and '0'/'1' and comes back as a Boolean.)
CREATE DOMAIN datetime AS timestamp(3);
UPDATE pg_cast SET castcontext = 'a'
 WHERE castsource = 'integer'::regtype AND casttarget = 'bit'::regtype;

CREATE FUNCTION tsql_bit_int_eq(bit, integer) RETURNS boolean IMMUTABLE LANGUAGE sql
    AS 'SELECT $1 = $2::bit(1)';
CREATE OPERATOR = (LEFTARG = bit, RIGHTARG = integer, FUNCTION = tsql_bit_int_eq);
CREATE FUNCTION tsql_bit_int_ne(bit, integer) RETURNS boolean IMMUTABLE LANGUAGE sql
    AS 'SELECT $1 <> $2::bit(1)';
CREATE OPERATOR <> (LEFTARG = bit, RIGHTARG = integer, FUNCTION = tsql_bit_int_ne);

-- + on text: concatenation (NULL when a side is NULL, as in T-SQL).
CREATE FUNCTION tsql_concat(text, text) RETURNS text IMMUTABLE LANGUAGE sql AS 'SELECT $1 || $2';
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_concat);

-- datetime + n: n days later.
CREATE FUNCTION tsql_mais_dias(timestamp, integer) RETURNS timestamp IMMUTABLE LANGUAGE sql
    AS 'SELECT $1 + make_interval(days => $2)';
CREATE OPERATOR + (LEFTARG = timestamp, RIGHTARG = integer, FUNCTION = tsql_mais_dias);
CREATE FUNCTION tsql_menos_dias(timestamp, integer) RETURNS timestamp IMMUTABLE LANGUAGE sql
    AS 'SELECT $1 - make_interval(days => $2)';
CREATE OPERATOR - (LEFTARG = timestamp, RIGHTARG = integer, FUNCTION = tsql_menos_dias);

-- isnull(a, b): b when a is NULL, in the type of a.
CREATE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible IMMUTABLE LANGUAGE sql
    AS 'SELECT coalesce($1, $2)';
CREATE FUNCTION isnull(text, text) RETURNS text IMMUTABLE LANGUAGE sql
    AS 'SELECT coalesce($1, $2)';
CREATE FUNCTION isnull(bit, integer) RETURNS bit IMMUTABLE LANGUAGE sql
    AS 'SELECT coalesce($1, $2::bit(1))';
CREATE FUNCTION isnull(text, integer) RETURNS text IMMUTABLE LANGUAGE sql
    AS 'SELECT coalesce($1, $2::text)';

-- len: length without trailing blanks.
CREATE FUNCTION len(text) RETURNS integer IMMUTABLE LANGUAGE sql AS 'SELECT length(rtrim($1))';

-- getdate(): the local date and time.
CREATE FUNCTION getdate() RETURNS timestamp VOLATILE LANGUAGE sql AS 'SELECT localtimestamp(3)';
