-- The DataStruct catalog: Grab structure fills it from a database and exports it as DataStruct.dat;
-- Update structure restores that file and compares a customer database with it.
-- Run against master:  osql -S <server> -d master -i DataStruct.sql
CREATE DATABASE DataStruct
GO
USE DataStruct
GO
CREATE TABLE tblTables (ID int NOT NULL, TableName nvarchar (128) NOT NULL)
GO
CREATE TABLE tblFields (TableID int NOT NULL, ID int NOT NULL, FieldName nvarchar (128) NOT NULL, FieldType nvarchar (128) NULL,
	[Default] nvarchar (4000) NULL, AllowNulls bit NOT NULL, Len int NULL, [Identity] bit NOT NULL,
	IdentitySeed int NULL, IdentityIncr int NULL)
GO
CREATE TABLE tblIndexes (ID int NOT NULL, Name nvarchar (128) NOT NULL, TableID int NOT NULL, IgnoreDups bit NULL, [Primary] bit NULL, [Unique] bit NULL)
GO
CREATE TABLE tblIndexDetails (IndexID int NOT NULL, TableID int NOT NULL, ColumnID int NULL, SerNum int NULL)
GO
CREATE TABLE tblProcedures (ID int NOT NULL, Name nvarchar (128) NOT NULL, [SQL] ntext NULL)
GO
CREATE TABLE tblTriggers (ID int NOT NULL, Name nvarchar (128) NOT NULL, [SQL] ntext NULL)
GO
CREATE TABLE tblViews (ID int NOT NULL, Name nvarchar (128) NOT NULL, [SQL] ntext NULL)
GO
CREATE TABLE tblRelations (ID int NOT NULL, TableID int NOT NULL, Name nvarchar (128) NOT NULL, CascadeUpdate bit NULL, CascadeDelete bit NULL)
GO
CREATE TABLE tblRelationDetails (RelationID int NOT NULL, FieldID int NULL, ForeignFieldID int NULL, ForeignTableID int NULL, SerNum int NULL)
GO
CREATE TABLE tbl_tmpTables (TableName nvarchar (128) NOT NULL, NewTable bit NOT NULL DEFAULT (0), OldTable bit NOT NULL DEFAULT (0))
GO
CREATE TABLE tbl_tmpIndexes (IndexName nvarchar (128) NULL, TableName nvarchar (128) NULL, NewIndex bit NOT NULL DEFAULT (0),
	OldIndex bit NOT NULL DEFAULT (0), [Primary] bit NULL, TableID int NULL, IndexID int NULL)
GO
CREATE TABLE tblUpdatingList (UpdateTable nvarchar (128) NOT NULL)
GO
-- The tables that Grab data copies into Updatedata.
INSERT INTO tblUpdatingList VALUES ('tbl_cntDistributors')
GO
INSERT INTO tblUpdatingList VALUES ('tbl_pdcItems')
GO
INSERT INTO tblUpdatingList VALUES ('tbl_pdcSeperation')
GO
INSERT INTO tblUpdatingList VALUES ('tbl_pdcCommon')
GO
INSERT INTO tblUpdatingList VALUES ('tbl_pdcCommonItems')
GO
INSERT INTO tblUpdatingList VALUES ('tbl_pdcItemsSuppliers')
GO
INSERT INTO tblUpdatingList VALUES ('tbl_pdcFinishList')
GO
INSERT INTO tblUpdatingList VALUES ('tbl_pdcFinish')
GO
INSERT INTO tblUpdatingList VALUES ('tbl_pdcFinishItemMap')
GO
INSERT INTO tblUpdatingList VALUES ('tbl_cntContacts')
GO
INSERT INTO tblUpdatingList VALUES ('tbl_cntAddresses')
GO
INSERT INTO tblUpdatingList VALUES ('tbl_cntPhones')
GO
INSERT INTO tblUpdatingList VALUES ('tbl_cntEMail')
GO
INSERT INTO tblUpdatingList VALUES ('tbl_pdcLengthUnits')
GO
INSERT INTO tblUpdatingList VALUES ('tbl_pclIndex')
GO
INSERT INTO tblUpdatingList VALUES ('tbl_pclItems')
GO
INSERT INTO tblUpdatingList VALUES ('tbl_pclProducts')
GO
INSERT INTO tblUpdatingList VALUES ('tblIcons')
GO
INSERT INTO tblUpdatingList VALUES ('tblPayment')
GO
INSERT INTO tblUpdatingList VALUES ('tblProperties')
GO
-- One row per column of each relation: PTable holds the foreign key, FTable is the table it references.
CREATE VIEW qryRelationsDetails AS SELECT r.ID AS RelationID, r.Name, pt.TableName AS PTable, ft.TableName AS FTable,
	pf.FieldName AS PField, ff.FieldName AS FField, r.CascadeDelete, r.CascadeUpdate, d.SerNum
	FROM tblRelations r INNER JOIN tblRelationDetails d ON d.RelationID = r.ID
	INNER JOIN tblTables pt ON pt.ID = r.TableID INNER JOIN tblTables ft ON ft.ID = d.ForeignTableID
	INNER JOIN tblFields pf ON pf.TableID = r.TableID AND pf.ID = d.FieldID
	INNER JOIN tblFields ff ON ff.TableID = d.ForeignTableID AND ff.ID = d.ForeignFieldID
GO
