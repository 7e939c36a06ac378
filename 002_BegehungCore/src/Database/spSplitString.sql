-- dbo.spSplitString(list, separator): the parts of a list such as a round's person numbers "P1;P2;", a row each (column
-- PNR). The round list's menu of recently assigned persons splits BGH.RG_PERSONEN.PERSON_PNR with it. Run after
-- BegehungCore.sql, as a batch of its own.
CREATE FUNCTION dbo.spSplitString(@list NVARCHAR(MAX), @separator NVARCHAR(1))
RETURNS TABLE
AS
RETURN (SELECT value AS PNR FROM STRING_SPLIT(@list, @separator))
