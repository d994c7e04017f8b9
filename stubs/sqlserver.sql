-- Stand-in for what SQL Server has and PostgreSQL lacks, for the program's T-SQL as written.
-- Loaded before src/schema.sql.
create schema if not exists dbo;
create function isnull(anycompatible, anycompatible) returns anycompatible language sql immutable as 'select coalesce($1, $2)';
create function dbo.textcat(text, text) returns text language sql immutable as 'select $1 || $2';
create operator + (leftarg = text, rightarg = text, function = dbo.textcat);
