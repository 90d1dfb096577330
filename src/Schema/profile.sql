CREATE TABLE [tblEquipmentProperties] ([EquipmentID] nvarchar(255), [PortName] nvarchar(255), [ProfileType] int, [Legend] nvarchar(255), [UnitsId] nvarchar(50), [AreaName] int);
CREATE TABLE [tblAreas] ([ID] int, [AreaName] nvarchar(255));
CREATE TABLE [tblAvailabilityProfileValues] ([AvailabilityVarId] nvarchar(255), [AvailabilityMin] float, [AvailabilityMax] float);
CREATE TABLE [tblDemandProfileValues] ([DemandProfileVarId] nvarchar(255), [DemandMin] float, [DemandMax] float);
CREATE TABLE [tblDemandVarMap] ([ID] nvarchar(255));
CREATE TABLE [tblAvailVarMap] ([ID] nvarchar(255));
