-- Stand-in for SQL Server: the T-SQL functions, types and operators that the plug-in's SQL uses,
-- made for PostgreSQL.

create domain datetime as timestamp(3);
create domain uniqueidentifier as uuid;

create function isnull(anycompatible, anycompatible) returns anycompatible
    language sql immutable as 'select coalesce($1, $2)';
create function len(anyelement) returns integer
    language sql immutable as 'select length(rtrim($1::text))';
create function getdate() returns timestamp
    language sql stable as 'select localtimestamp';
create function year(timestamp) returns integer
    language sql immutable as 'select extract(year from $1)::integer';
create function datefromparts(integer, integer, integer) returns date
    language sql immutable as 'select make_date($1, $2, $3)';
create function newid() returns uuid
    language sql volatile as 'select gen_random_uuid()';

-- String concatenation with +.
create operator + (leftarg = text, rightarg = text, function = textcat);

-- A bit column compared with a number (IsQuittiert = 1), and set from a boolean parameter.
create function bit_eq_int(bit, integer) returns boolean
    language sql immutable as 'select $1 = $2::bit(1)';
create operator = (leftarg = bit, rightarg = integer, function = bit_eq_int);
create function bool_to_bit(boolean) returns bit
    language sql immutable as 'select case when $1 then B''1'' else B''0'' end';
create cast (boolean as bit) with function bool_to_bit(boolean) as assignment;
