-- The Manufacturing module's own database objects (SQL Server). Statements are separated by GO
-- lines; each object is dropped first, so the script can run again.

-- MOWorkOrder.CreateWarehouseDoc reads this: one row per completion (IDMOMaterial NULL) and one
-- per material of a completion. A material row has its completion's work order, status,
-- ExDocType, end date and operation, and the material's own article, store, unit and quantity.
-- A completion row's unit is its article's unit. Series and document type come from the order,
-- so all rows of one order share them.
DROP VIEW IF EXISTS MOWorkOrder_Operations
GO
CREATE VIEW MOWorkOrder_Operations AS
SELECT C.ID AS IDMOCompletion, NULL AS IDMOMaterial, C.IDMOWorkOrder AS IDMOWorkOrder, C.[Status] AS [Status],
  C.ExDocType AS ExDocType, C.EndDate AS EndDate, C.IDGRArticle AS IDGRArticle, C.IDDRStore AS IDDRStore,
  A.IDGRUnit AS IDGRUnit, C.Quantity AS Quantity, C.IDMOOperation AS IDMOOperation, OP.IDMOOrder AS IDMOOrder,
  OP.OpNo AS OpNo, OP.NextOpNo AS NextOpNo, O.IDGRDocSeries AS IDGRDocSeries, S.IDGRDocType AS IDGRDocType
FROM MOCompletion C
 LEFT JOIN GRArticle A ON A.ID = C.IDGRArticle
 LEFT JOIN MOOperation OP ON OP.ID = C.IDMOOperation
 LEFT JOIN MOOrder O ON O.ID = OP.IDMOOrder
 LEFT JOIN GRDocSeries S ON S.ID = O.IDGRDocSeries
UNION ALL
SELECT C.ID, M.ID, C.IDMOWorkOrder, C.[Status],
  C.ExDocType, C.EndDate, M.IDGRArticle, M.IDDRStore,
  M.IDGRUnit, M.Quantity, C.IDMOOperation, OP.IDMOOrder,
  OP.OpNo, OP.NextOpNo, O.IDGRDocSeries, S.IDGRDocType
FROM MOMaterial M
 INNER JOIN MOCompletion C ON C.ID = M.IDMOCompletion
 LEFT JOIN MOOperation OP ON OP.ID = C.IDMOOperation
 LEFT JOIN MOOrder O ON O.ID = OP.IDMOOrder
 LEFT JOIN GRDocSeries S ON S.ID = O.IDGRDocSeries
GO

-- MPReport.MakeReport calls this: the hours the work centre's calendar gives on @Day, the sum of
-- HourCount over the rows of its MRCapacity whose weekday flag (WD1 = Sunday) is set and whose
-- BeginDate..EndDate holds the day; a date on or before 1900-01-01 (or none) bounds nothing.
DROP FUNCTION IF EXISTS dbo.DayResource
GO
CREATE FUNCTION dbo.DayResource(@Day datetime, @IDMRWorkCentre int)
RETURNS numeric
AS
BEGIN
  RETURN (SELECT isnull(sum(MRCapacityRow.HourCount), 0)
    FROM MRWorkCentre
     INNER JOIN MRCapacity ON MRCapacity.ID = MRWorkCentre.IDMRCapacity
     INNER JOIN MRCapacityRow ON MRCapacityRow.IDMRCapacity = MRCapacity.ID
    WHERE MRWorkCentre.ID = @IDMRWorkCentre
     AND CASE datepart(dw, @Day) WHEN 1 THEN MRCapacityRow.WD1 WHEN 2 THEN MRCapacityRow.WD2
       WHEN 3 THEN MRCapacityRow.WD3 WHEN 4 THEN MRCapacityRow.WD4 WHEN 5 THEN MRCapacityRow.WD5
       WHEN 6 THEN MRCapacityRow.WD6 WHEN 7 THEN MRCapacityRow.WD7 END <> 0
     AND (isnull(MRCapacityRow.BeginDate, 0) <= { d '1900-01-01'} OR MRCapacityRow.BeginDate <= @Day)
     AND (isnull(MRCapacityRow.EndDate, 0) <= { d '1900-01-01'} OR MRCapacityRow.EndDate >= @Day))
END
GO
