-- GenerateTableOfValues: the values of a delimited list, one row each in column [value]. The
-- escape character makes the next character literal, so "a\,b,c" with ',' and '\' gives "a,b"
-- and "c". A NULL or empty list gives no rows.
CREATE FUNCTION $full_function_name$ (@list NVARCHAR(MAX), @delimiter NCHAR(1), @escape NCHAR(1))
RETURNS @values TABLE ([value] NVARCHAR(MAX))
AS
BEGIN
    IF @list IS NULL OR @list = N''
        RETURN;
    DECLARE @value NVARCHAR(MAX) = N'', @i INT = 1, @length INT = DATALENGTH(@list) / 2, @c NCHAR(1);
    WHILE @i <= @length
    BEGIN
        SET @c = SUBSTRING(@list, @i, 1);
        IF @c = @escape AND @i < @length
        BEGIN
            SET @i = @i + 1;
            SET @value = @value + SUBSTRING(@list, @i, 1);
        END
        ELSE IF @c = @delimiter
        BEGIN
            INSERT INTO @values ([value]) VALUES (@value);
            SET @value = N'';
        END
        ELSE
            SET @value = @value + @c;
        SET @i = @i + 1;
    END
    INSERT INTO @values ([value]) VALUES (@value);
    RETURN;
END
