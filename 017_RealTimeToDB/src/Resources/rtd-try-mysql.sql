-- A try of RealTimeToDB on MariaDB or MySQL (mysql backend < rtd-try-mysql.sql): the configuration tables
-- of rtd-configuration.sql, a source table that the RTD database-table topic reads through
-- DataProviders/rtdb_try_my.config, and two target tables.
--   rtdb_try_quotes   updated by its key symbol: RTD server information, an RTD database-table
--                     topic, a DDE item (service TRYDDE: lines such as "TRYDDE|quotes!AAA.last=1.5" in
--                     dde-values.txt beside NDde.dll feed it) and =NOW()
--   rtdb_try_history  IS_HISTORY: a row is inserted for each change; its rows come from LOAD_CODE
DROP TABLE IF EXISTS rtd_tables, rtd_fields, rtdb_try_quotes, rtdb_try_history, rtdb_try_source;

CREATE TABLE rtd_tables (TABLE_SCHEMA VARCHAR(128), TABLE_NAME VARCHAR(128) NOT NULL, LOAD_CODE VARCHAR(4000), IS_HISTORY INTEGER, TIME_ZONE VARCHAR(64), RTD_INSTANCE_NAME VARCHAR(64));
CREATE TABLE rtd_fields (TABLE_SCHEMA VARCHAR(128), TABLE_NAME VARCHAR(128) NOT NULL, COLUMN_NAME VARCHAR(128) NOT NULL, RTD_FORMULA VARCHAR(1024), IS_DISABLED INTEGER);

CREATE TABLE rtdb_try_source (symbol VARCHAR(10) PRIMARY KEY, price DOUBLE);
INSERT INTO rtdb_try_source VALUES ('AAA', 10.5), ('BBB', 20.25);

CREATE TABLE rtdb_try_quotes (symbol VARCHAR(10) PRIMARY KEY, rtd_version VARCHAR(10), rtd_price DOUBLE, dde_last DOUBLE, updated DATETIME);
INSERT INTO rtdb_try_quotes (symbol) VALUES ('AAA'), ('BBB');

CREATE TABLE rtdb_try_history (id INT AUTO_INCREMENT PRIMARY KEY, symbol VARCHAR(10), rtd_price DOUBLE, updated DATETIME);

INSERT INTO rtd_tables (TABLE_NAME, LOAD_CODE, IS_HISTORY) VALUES ('rtdb_try_history', 'SELECT symbol FROM rtdb_try_source ORDER BY symbol', 1);
INSERT INTO rtd_fields (TABLE_NAME, COLUMN_NAME, RTD_FORMULA) VALUES
 ('rtdb_try_quotes', 'symbol', NULL),
 ('rtdb_try_quotes', 'rtd_version', '=RTD("galtario.rtd",,"RTD_SERVER_VERSION")'),
 ('rtdb_try_quotes', 'rtd_price', '=RTD("galtario.rtd",,"rtdb_try_my","rtdb_try_source","[symbol]","price")'),
 ('rtdb_try_quotes', 'dde_last', '=TRYDDE|quotes!''[symbol].last'''),
 ('rtdb_try_quotes', 'updated', '=NOW()'),
 ('rtdb_try_history', 'id', NULL),
 ('rtdb_try_history', 'symbol', NULL),
 ('rtdb_try_history', 'rtd_price', '=RTD("galtario.rtd",,"rtdb_try_my","rtdb_try_source","[symbol]","price")'),
 ('rtdb_try_history', 'updated', '=NOW()');
