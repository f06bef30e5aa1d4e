-- Configuration tables that RealTimeToDB reads at Start (rdDatabase), in plain SQL that
-- PostgreSQL, MySQL/MariaDB, SQL Server, Oracle, DB2 and NuoDB accept as it stands
-- (SQL Server Compact: write NVARCHAR for VARCHAR and leave out TABLE_SCHEMA's value).
-- Create them in the database that holds the target tables; a schema may hold its own pair.
--
-- rtd_tables: one optional row per target table.
--   LOAD_CODE          SQL whose result is checked every RefreshTaskInterval; a change reloads the table
--   IS_HISTORY         1: every change inserts a row; 0 or NULL: the row found by the key is updated
--   TIME_ZONE          the table's time zone for =TABLENOW(), empty for the local one
--   RTD_INSTANCE_NAME  only the RealTimeToDB instance of this name (appSettings InstanceName) loads the table
--   A table that does not exist in the database counts as disabled.
-- rtd_fields: one row per target column that receives data.
--   RTD_FORMULA        =RTD("progid",,"topic1",...), =service|topic!item (DDE), =NOW(), =UTCNOW(), ...
--   IS_DISABLED        1: the column is left out

CREATE TABLE rtd_tables (
    TABLE_SCHEMA VARCHAR(128),
    TABLE_NAME VARCHAR(128) NOT NULL,
    LOAD_CODE VARCHAR(4000),
    IS_HISTORY INTEGER,
    TIME_ZONE VARCHAR(64),
    RTD_INSTANCE_NAME VARCHAR(64)
);

CREATE TABLE rtd_fields (
    TABLE_SCHEMA VARCHAR(128),
    TABLE_NAME VARCHAR(128) NOT NULL,
    COLUMN_NAME VARCHAR(128) NOT NULL,
    RTD_FORMULA VARCHAR(1024),
    IS_DISABLED INTEGER
);
