-- Returns the next number for @itemName (1 the first time), and keeps it as the last one used.
CREATE PROCEDURE pgspNextIDGet @itemName nvarchar(50)
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @next int;
    UPDATE NextID SET @next = ni_value = ni_value + 1 WHERE ni_name = @itemName;
    IF @next IS NULL
    BEGIN
        SET @next = 1;
        INSERT INTO NextID (ni_name, ni_value) VALUES (@itemName, @next);
    END
    SELECT @next AS NextID;
END
