-- Configuration the add-in reads from a PostgreSQL database (schema xls).
--   xls.objects       objects of the default query list beyond the database's own tables,
--                     views and routines, and the procedures that save changes of an object
--   xls.handlers      event handlers of objects and columns (DbHandlerInfo), and the value
--                     lists of parameters (EVENT_NAME ParameterValues)
--   xls.translations  names, descriptions and comments of objects and columns per language
--   xls.formats       table formats saved in the database
-- A named query list is any table or view with the columns of xls.objects.

CREATE SCHEMA IF NOT EXISTS xls;

CREATE TABLE IF NOT EXISTS xls.objects (
    ID serial PRIMARY KEY,
    TABLE_SCHEMA varchar(128) NOT NULL,
    TABLE_NAME varchar(128) NOT NULL,
    TABLE_TYPE varchar(128) NOT NULL,
    TABLE_CODE text,
    INSERT_PROCEDURE text,
    UPDATE_PROCEDURE text,
    DELETE_PROCEDURE text,
    PROCEDURE_TYPE varchar(128),
    UNIQUE (TABLE_SCHEMA, TABLE_NAME)
);

CREATE TABLE IF NOT EXISTS xls.handlers (
    ID serial PRIMARY KEY,
    TABLE_SCHEMA varchar(128) NOT NULL,
    TABLE_NAME varchar(128) NOT NULL,
    COLUMN_NAME varchar(128),
    EVENT_NAME varchar(25) NOT NULL,
    HANDLER_SCHEMA varchar(128),
    HANDLER_NAME varchar(128),
    HANDLER_TYPE varchar(25),
    HANDLER_CODE text,
    TARGET_WORKSHEET varchar(256),
    MENU_ORDER integer,
    EDIT_PARAMETERS boolean
);

CREATE TABLE IF NOT EXISTS xls.translations (
    ID serial PRIMARY KEY,
    TABLE_SCHEMA varchar(128) NOT NULL,
    TABLE_NAME varchar(128) NOT NULL,
    COLUMN_NAME varchar(128),
    LANGUAGE_NAME varchar(10) NOT NULL,
    TRANSLATED_NAME varchar(128),
    TRANSLATED_DESC varchar(1024),
    TRANSLATED_COMMENT varchar(2000)
);

CREATE TABLE IF NOT EXISTS xls.formats (
    ID serial PRIMARY KEY,
    TABLE_SCHEMA varchar(128) NOT NULL,
    TABLE_NAME varchar(128) NOT NULL,
    TABLE_EXCEL_FORMAT_XML text,
    UNIQUE (TABLE_SCHEMA, TABLE_NAME)
);
