-- the tables of the current database with their engines
select table_name, engine
from information_schema.tables
where table_schema = database() -- this database only
