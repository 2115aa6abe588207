-- GenerateTableOfIDs: the ids of a comma-separated id list, one row each (ItemCriteria's
-- "IN (SELECT [ID] FROM GenerateTableOfIDs(@idlist))").
CREATE FUNCTION $full_function_name$ (@idlist NVARCHAR(MAX))
RETURNS @ids TABLE ([ID] CHAR(32) NOT NULL)
AS
BEGIN
    DECLARE @start INT = 1, @end INT;
    WHILE @start <= LEN(@idlist)
    BEGIN
        SET @end = CHARINDEX(N',', @idlist, @start);
        IF @end = 0
            SET @end = LEN(@idlist) + 1;
        INSERT INTO @ids ([ID]) VALUES (LTRIM(RTRIM(SUBSTRING(@idlist, @start, @end - @start))));
        SET @start = @end + 1;
    END
    RETURN;
END
