-- The tables that the library's queries read, with only the columns those queries use.
CREATE SCHEMA BGH;
CREATE TABLE T_AI_Prompts (UID varchar(36) NOT NULL PRIMARY KEY, DisplayName varchar(200), Prompt varchar(8000), Description varchar(2000));
CREATE TABLE T_AI_Prompts_ASSIGN (PromptID varchar(36) NOT NULL, ASSIGN_TYPE varchar(50) NOT NULL, ASSIGN_VALUE varchar(200) NOT NULL);
CREATE TABLE T_DOC_WORDTOCAT (CategoryID varchar(36) NOT NULL, WID int NOT NULL, Word varchar(200));
CREATE TABLE t_firmenverwaltung (gewerk varchar(200));
CREATE TABLE BGH.RG_LOOKUP (ID int NOT NULL PRIMARY KEY, Bereich varchar(100), SUBBEREICH varchar(100), VALUE_STR varchar(200), Sort int);
