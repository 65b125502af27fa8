-- Stand-in for SQL Server's catalog: views sysobjects and syscolumns (column NAME) over this database's
-- tables and columns, so that the pages' branch for a DBType other than "MySQL" runs on MariaDB.
CREATE OR REPLACE VIEW sysobjects AS SELECT table_name AS NAME FROM information_schema.tables WHERE table_schema = DATABASE();
CREATE OR REPLACE VIEW syscolumns AS SELECT column_name AS NAME FROM information_schema.columns WHERE table_schema = DATABASE();
