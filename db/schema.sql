-- The tables of a company's production-plan database that Connector.Store writes and reads,
-- in their plainest working form: only the columns that the library names. InnoDB, so that a
-- failed Store rolls back. Dates are kept as the library writes them: YYYYMMDDhhmmss text.
CREATE TABLE IF NOT EXISTS m2calc (`Id` VARCHAR(64) PRIMARY KEY, `Vars` VARCHAR(255), `Units` VARCHAR(255), `Alg` VARCHAR(255));
CREATE TABLE IF NOT EXISTS m2comd (`Id` VARCHAR(128) PRIMARY KEY, `ConsMin` DOUBLE, `ConsMax` DOUBLE, `CostMin` DOUBLE, `CO2` DOUBLE, `Id_Unit` VARCHAR(64), `Seconds` DOUBLE, `Daily` TINYINT, `IO` TINYINT);
CREATE TABLE IF NOT EXISTS m2come (`Id` VARCHAR(128) PRIMARY KEY, `ConsMin` DOUBLE, `ConsMax` DOUBLE, `CostMin` DOUBLE, `CO2` DOUBLE, `Id_Unit` VARCHAR(64), `Seconds` DOUBLE, `Daily` TINYINT, `IO` TINYINT);
CREATE TABLE IF NOT EXISTS m2coty (`Id` VARCHAR(64) PRIMARY KEY, `Desc` VARCHAR(255), `Id_Unit` VARCHAR(64), `Cost` DOUBLE, `Id_Curr` VARCHAR(64));
CREATE TABLE IF NOT EXISTS m2curr (`Id` VARCHAR(64) PRIMARY KEY, `Order` INT, `Equiv` DOUBLE);
CREATE TABLE IF NOT EXISTS m2deli (`Id_Devi` VARCHAR(64), `Id_Line` VARCHAR(64), PRIMARY KEY (`Id_Devi`, `Id_Line`));
CREATE TABLE IF NOT EXISTS m2dema (`Id_Devi` VARCHAR(64), `Id_Mach` VARCHAR(64), PRIMARY KEY (`Id_Devi`, `Id_Mach`));
CREATE TABLE IF NOT EXISTS m2lili (`Id_Line1` VARCHAR(64), `Id_Line2` VARCHAR(64), PRIMARY KEY (`Id_Line1`, `Id_Line2`));
CREATE TABLE IF NOT EXISTS m2lima (`Id_Line` VARCHAR(64), `Id_Mach` VARCHAR(64), PRIMARY KEY (`Id_Line`, `Id_Mach`));
CREATE TABLE IF NOT EXISTS m2line (`Id` VARCHAR(64) PRIMARY KEY, `Desc` VARCHAR(255), `EType` INT, `WBS` VARCHAR(64));
CREATE TABLE IF NOT EXISTS m2mach (`Id` VARCHAR(64) PRIMARY KEY, `Order` INT, `Desc` VARCHAR(255), `Id_Calc` VARCHAR(64), `CycleT` DOUBLE, `MaxCycleT` DOUBLE, `CycleQ` DOUBLE, `Id_Unit` VARCHAR(64), `Opers` INT, `Resps` VARCHAR(64), `StShort` INT, `PrShort` INT, `LockRec` INT, `GenPStart` TINYINT, `LimProdToSche` TINYINT, `WBS` VARCHAR(64));
CREATE TABLE IF NOT EXISTS m2macs (`Id` VARCHAR(64) PRIMARY KEY);
CREATE TABLE IF NOT EXISTS m2mtp1 (`Id` VARCHAR(128) PRIMARY KEY);
CREATE TABLE IF NOT EXISTS m2mtp2 (`Id` VARCHAR(255) PRIMARY KEY, `CycleT` DOUBLE, `CycleQ` DOUBLE, `NPCAuto` INT, `ActPct` INT, `Opers` INT, `Id_Calc` VARCHAR(64), `DisallowConf` TINYINT);
CREATE TABLE IF NOT EXISTS m2peli (`Id_Pers` VARCHAR(64), `Id_Line` VARCHAR(64), PRIMARY KEY (`Id_Pers`, `Id_Line`));
CREATE TABLE IF NOT EXISTS m2pema (`Id_Pers` VARCHAR(64), `Id_Mach` VARCHAR(64), PRIMARY KEY (`Id_Pers`, `Id_Mach`));
CREATE TABLE IF NOT EXISTS m2pers (`Id` VARCHAR(64) PRIMARY KEY, `Name` VARCHAR(255));
CREATE TABLE IF NOT EXISTS m2prod (`Id` VARCHAR(64) PRIMARY KEY, `Desc` VARCHAR(255));
CREATE TABLE IF NOT EXISTS m2sche (`Id` VARCHAR(64) PRIMARY KEY, `MachDate` VARCHAR(128), `OrderId` VARCHAR(64), `id_prod` VARCHAR(64), `QT` DOUBLE, `Target` DOUBLE, `SetupTime` DOUBLE, `ProcessingTime` DOUBLE, `TeardownTime` DOUBLE, `DueDate` VARCHAR(14), `Status` INT, `Started` VARCHAR(14), `Ended` VARCHAR(14), `Comment` TEXT, `Ref` VARCHAR(64), `Id_Author` VARCHAR(64), `Created` VARCHAR(14), `Id_Mod` VARCHAR(64), `Modified` VARCHAR(14), `Link` VARCHAR(255), `URL` VARCHAR(255), `Id_TU` VARCHAR(64), `Step` INT, `Id_Sche` VARCHAR(64), `Work` VARCHAR(255), `WBS` VARCHAR(64), `Esti` VARCHAR(64), `DisableNotif` TINYINT);
CREATE TABLE IF NOT EXISTS m2tius (`Id` VARCHAR(64) PRIMARY KEY, `Desc` VARCHAR(255));
CREATE TABLE IF NOT EXISTS m2tsio (`Id` VARCHAR(64) PRIMARY KEY, `MachDate` VARCHAR(128), `Id2` VARCHAR(64), `IO` TINYINT, `Id_Prod` VARCHAR(64), `QT` DOUBLE, `Target` DOUBLE, `Ref` VARCHAR(64), `PN` VARCHAR(64), `QTPrev` DOUBLE, `Id_Sync` VARCHAR(64), `DueDate` VARCHAR(14), `Work` VARCHAR(255));
CREATE TABLE IF NOT EXISTS m2tspf (`Id` VARCHAR(64) PRIMARY KEY, `MachDate` VARCHAR(128), `Id_Pers` VARCHAR(64), `InOut` DOUBLE, `OperNames` TEXT, `Id_Author` VARCHAR(64), `Created` VARCHAR(14));
CREATE TABLE IF NOT EXISTS m2unit (`Id` VARCHAR(64) PRIMARY KEY, `Order` INT);
