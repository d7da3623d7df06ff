// Stand-in for Microsoft SQL Server's catalog: the sys.* and INFORMATION_SCHEMA views the program reads,
// as MariaDB views over information_schema limited to the database in use (schema shown as dbo).
// A table's object_id is CRC32 of its lower-case name, the same number OBJECT_ID() gives.
// MariaDB (lower_case_table_names=1) keeps table names lower-cased: the name as written in CREATE TABLE
// or SELECT INTO is kept in the table `standin_table_names`, and the views show that one.
namespace SqlServerStandIn;

static class Catalog
{
    public const string Names = "`standin_table_names`";
    const string Own = "('standin_table_names','sys_columns','sys_indexes','sys_default_constraints','information_schema_tables','information_schema_columns')";

    public static readonly string[] Views =
    {
        $"CREATE TABLE IF NOT EXISTS {Names} (lname VARCHAR(64) NOT NULL PRIMARY KEY, name VARCHAR(64) NOT NULL)",

        "CREATE OR REPLACE VIEW `sys_columns` AS SELECT c.COLUMN_NAME AS name, CRC32(LOWER(c.TABLE_NAME)) AS object_id, " +
        "c.ORDINAL_POSITION AS column_id, CASE WHEN c.COLUMN_DEFAULT IS NULL OR c.COLUMN_DEFAULT = 'NULL' THEN 0 " +
        "ELSE CRC32(CONCAT(LOWER(c.TABLE_NAME), '.', LOWER(c.COLUMN_NAME))) END AS default_object_id, " +
        "CASE WHEN c.IS_NULLABLE = 'YES' THEN 1 ELSE 0 END AS is_nullable, " +
        "CASE WHEN c.EXTRA LIKE '%auto_increment%' THEN 1 ELSE 0 END AS is_identity, c.CHARACTER_MAXIMUM_LENGTH AS max_length " +
        "FROM information_schema.COLUMNS c WHERE c.TABLE_SCHEMA = DATABASE()",

        "CREATE OR REPLACE VIEW `sys_indexes` AS SELECT DISTINCT s.INDEX_NAME AS name, CRC32(LOWER(s.TABLE_NAME)) AS object_id, " +
        "CASE WHEN s.INDEX_NAME = 'PRIMARY' THEN 1 ELSE 0 END AS is_primary_key, 1 - s.NON_UNIQUE AS is_unique " +
        "FROM information_schema.STATISTICS s WHERE s.TABLE_SCHEMA = DATABASE()",

        // Defaults here are column attributes, not named constraints, so there are none to list.
        "CREATE OR REPLACE VIEW `sys_default_constraints` AS SELECT CAST(NULL AS CHAR(128)) AS name, 0 AS object_id, " +
        "0 AS parent_object_id, 0 AS parent_column_id, CAST(NULL AS CHAR(255)) AS definition FROM DUAL WHERE 1 = 0",

        "CREATE OR REPLACE VIEW `information_schema_tables` AS SELECT DATABASE() AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, " +
        "COALESCE(n.name, t.TABLE_NAME) AS TABLE_NAME, CASE WHEN t.TABLE_TYPE = 'VIEW' THEN 'VIEW' ELSE 'BASE TABLE' END AS TABLE_TYPE " +
        $"FROM information_schema.TABLES t LEFT JOIN {Names} n ON n.lname = t.TABLE_NAME WHERE t.TABLE_SCHEMA = DATABASE() AND t.TABLE_NAME NOT IN {Own}",

        "CREATE OR REPLACE VIEW `information_schema_columns` AS SELECT DATABASE() AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, " +
        "COALESCE(n.name, c.TABLE_NAME) AS TABLE_NAME, c.COLUMN_NAME, c.ORDINAL_POSITION, c.COLUMN_DEFAULT, c.IS_NULLABLE, " +
        "CASE WHEN c.COLUMN_TYPE = 'char(36)' THEN 'uniqueidentifier' WHEN c.COLUMN_TYPE = 'tinyint(1)' THEN 'bit' " +
        "WHEN c.DATA_TYPE IN ('varchar', 'text', 'mediumtext', 'longtext', 'tinytext') THEN 'nvarchar' WHEN c.DATA_TYPE = 'char' THEN 'nchar' " +
        "WHEN c.DATA_TYPE = 'double' THEN 'float' WHEN c.DATA_TYPE = 'float' THEN 'real' " +
        "WHEN c.DATA_TYPE IN ('blob', 'longblob', 'mediumblob', 'varbinary') THEN 'varbinary' ELSE c.DATA_TYPE END AS DATA_TYPE, " +
        "CASE WHEN c.CHARACTER_MAXIMUM_LENGTH > 4000 THEN -1 ELSE c.CHARACTER_MAXIMUM_LENGTH END AS CHARACTER_MAXIMUM_LENGTH, " +
        "c.NUMERIC_PRECISION, c.NUMERIC_SCALE " +
        $"FROM information_schema.COLUMNS c LEFT JOIN {Names} n ON n.lname = c.TABLE_NAME WHERE c.TABLE_SCHEMA = DATABASE() AND c.TABLE_NAME NOT IN {Own}",
    };
}
