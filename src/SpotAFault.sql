-- SQL Server store of SpotAFault: run once in the database that the connection string names.
CREATE TABLE SpotAFault_Events (
    EventID nvarchar(36) NOT NULL PRIMARY KEY,
    ApplicationName nvarchar(256) NOT NULL,
    EventCode int NOT NULL,
    EventDetailCode int NOT NULL,
    EventMessage nvarchar(max) NOT NULL,
    EventTime datetime NOT NULL,
    EventType int NOT NULL,
    EventDetails varbinary(max) NOT NULL
)
GO

CREATE PROCEDURE SpotAFault_InsertEvent
    @EventID nvarchar(36), @ApplicationName nvarchar(256), @EventCode int, @EventDetailCode int,
    @EventMessage nvarchar(max), @EventTime datetime, @EventType int, @EventDetails varbinary(max)
AS
    INSERT INTO SpotAFault_Events (EventID, ApplicationName, EventCode, EventDetailCode, EventMessage, EventTime, EventType, EventDetails)
    VALUES (@EventID, @ApplicationName, @EventCode, @EventDetailCode, @EventMessage, @EventTime, @EventType, @EventDetails)
GO

CREATE PROCEDURE SpotAFault_SelectEvents @StartDate datetime, @EndDate datetime
AS
    SELECT EventID, ApplicationName, EventCode, EventDetailCode, EventMessage, EventTime, EventType
    FROM SpotAFault_Events WHERE EventTime >= @StartDate AND EventTime <= @EndDate
    ORDER BY EventTime DESC
GO

CREATE PROCEDURE SpotAFault_SelectEvent @EventID nvarchar(36)
AS
    SELECT EventDetails FROM SpotAFault_Events WHERE EventID = @EventID
GO

CREATE PROCEDURE SpotAFault_DeleteEvent @EventID nvarchar(36)
AS
    DELETE FROM SpotAFault_Events WHERE EventID = @EventID
GO
