-- A stand-in for the ISA speed-limit database (outside the product) that 079's SpeedLimitWorker calls through the
-- system_isa_connectionstring setting; the SQL Server stand-in makes the database "isa" from this file (--db isa=...).
-- A run hands it limits as rows of speed_limit: a latitude/longitude box and the limit within it.
CREATE TABLE [dbo].[speed_limit] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [dec_latitude_min] DECIMAL(9,6) NOT NULL,
  [dec_latitude_max] DECIMAL(9,6) NOT NULL, [dec_longitude_min] DECIMAL(9,6) NOT NULL, [dec_longitude_max] DECIMAL(9,6) NOT NULL,
  [int_speed_limit] INT NOT NULL);
GO
-- The limit of the smallest box that holds the point, as the return value; 0 where no box holds it.
CREATE PROCEDURE [dbo].[get_speed_limit_at_coordinate] @Latitude DECIMAL(9,6), @Longitude DECIMAL(9,6)
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @limit INT;
    SELECT TOP 1 @limit = [int_speed_limit] FROM [dbo].[speed_limit]
    WHERE @Latitude BETWEEN [dec_latitude_min] AND [dec_latitude_max] AND @Longitude BETWEEN [dec_longitude_min] AND [dec_longitude_max]
    ORDER BY ([dec_latitude_max] - [dec_latitude_min]) * ([dec_longitude_max] - [dec_longitude_min]);
    RETURN ISNULL(@limit, 0);
END
GO
