CREATE FUNCTION "IXVINOR_VentileFrets"(pObjType VARCHAR(20), pDocEntry INT, pLineNum INT) RETURNS DECIMAL(21,6)
RETURN (SELECT COALESCE(SUM("Frais"), 0) FROM "SDOne_VentilationFret" WHERE "ObjType" = pObjType AND "DocEntry" = pDocEntry AND "LineNum" = pLineNum)
