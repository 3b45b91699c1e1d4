-- Table types for table-valued parameters; columns are matched by position.
CREATE TYPE KeyList AS TABLE (ID int)
GO
CREATE TYPE ForeignKeyList AS TABLE (ID int, ForeignID int)
GO
