CREATE PROCEDURE "IXVINOR_SDOne_Marge"(IN pDossier VARCHAR(50), IN pRegMethod VARCHAR(20), IN pValAchat VARCHAR(1), IN pValActCour VARCHAR(1), IN pValActClot VARCHAR(1), IN pValFrais VARCHAR(1))
BEGIN
/* The lines of the case and their grouping value. Four: the supplier of a purchase document, else the preferred supplier of the item; FrnName: that supplier name; Spec: the field named in the settings, as IXVINOR_GetDossiersDoc gives it. */
CALL "IXVINOR_GetDossiersDoc"(pDossier);
DROP TEMPORARY TABLE IF EXISTS "TMP_LIGNES";
CREATE TEMPORARY TABLE "TMP_LIGNES" AS SELECT L."ObjType", L."DocEntry", L."LineNum", L."LineTotal", L."Quantity" * COALESCE(I."LstEvlPric", 0) AS "Base",
  CASE pRegMethod WHEN 'Projet' THEN L."Project" WHEN 'Profit' THEN L."OcrCode" WHEN 'GrpArt' THEN CAST(I."ItmsGrpCod" AS VARCHAR(10)) WHEN 'Four' THEN COALESCE(L."CardCode", I."CardCode") WHEN 'FrnName' THEN F."CardName" WHEN 'Spec' THEN D."SpecificRegr" ELSE L."ItemCode" END AS "Regr"
FROM (SELECT '23' AS "ObjType", T1."DocEntry", T1."LineNum", T1."ItemCode", T1."Project", T1."OcrCode", CAST(NULL AS VARCHAR(15)) AS "CardCode", T1."Quantity", T1."LineTotal" AS "LineTotal" FROM "QUT1" T1 WHERE T1."U_IXVINOR_Dossier" = pDossier
UNION ALL SELECT '17' AS "ObjType", T1."DocEntry", T1."LineNum", T1."ItemCode", T1."Project", T1."OcrCode", CAST(NULL AS VARCHAR(15)) AS "CardCode", T1."Quantity", T1."LineTotal" AS "LineTotal" FROM "RDR1" T1 WHERE T1."U_IXVINOR_Dossier" = pDossier
UNION ALL SELECT '13' AS "ObjType", T1."DocEntry", T1."LineNum", T1."ItemCode", T1."Project", T1."OcrCode", CAST(NULL AS VARCHAR(15)) AS "CardCode", T1."Quantity", T1."LineTotal" AS "LineTotal" FROM "INV1" T1 WHERE T1."U_IXVINOR_Dossier" = pDossier
UNION ALL SELECT '14-' AS "ObjType", T1."DocEntry", T1."LineNum", T1."ItemCode", T1."Project", T1."OcrCode", CAST(NULL AS VARCHAR(15)) AS "CardCode", T1."Quantity", -T1."LineTotal" AS "LineTotal" FROM "RIN1" T1 WHERE T1."U_IXVINOR_Dossier" = pDossier
UNION ALL SELECT '18' AS "ObjType", T1."DocEntry", T1."LineNum", T1."ItemCode", T1."Project", T1."OcrCode", T0."CardCode" AS "CardCode", T1."Quantity", T1."LineTotal" AS "LineTotal" FROM "PCH1" T1 INNER JOIN OPCH T0 ON T0."DocEntry" = T1."DocEntry" WHERE T1."U_IXVINOR_Dossier" = pDossier
UNION ALL SELECT '19-' AS "ObjType", T1."DocEntry", T1."LineNum", T1."ItemCode", T1."Project", T1."OcrCode", T0."CardCode" AS "CardCode", T1."Quantity", -T1."LineTotal" AS "LineTotal" FROM "RPC1" T1 INNER JOIN ORPC T0 ON T0."DocEntry" = T1."DocEntry" WHERE T1."U_IXVINOR_Dossier" = pDossier) L
LEFT JOIN OITM I ON I."ItemCode" = L."ItemCode" LEFT JOIN OCRD F ON F."CardCode" = COALESCE(L."CardCode", I."CardCode")
LEFT JOIN "TMP_DOSSIERSDOC" D ON D."ObjType" = L."ObjType" AND D."DocEntry" = L."DocEntry" AND D."LineNum" = L."LineNum";
DROP TEMPORARY TABLE IF EXISTS "TMP_MARGE";
CREATE TEMPORARY TABLE "TMP_MARGE" ("SpecificRegr" VARCHAR(100), "PreCa" DECIMAL(21,6), "PreBase" DECIMAL(21,6), "PostCA" DECIMAL(21,6), "PostAchat" DECIMAL(21,6), "PostTemps" DECIMAL(21,6), "PostFrais" DECIMAL(21,6));
/* Theoretical: the lines of the base documents chosen for the case; realised: invoices less credit notes, purchases less returns when valued, activities open or closed when ticked, fees when valued. */
INSERT INTO "TMP_MARGE"
SELECT L."Regr", CASE WHEN L."ObjType" IN ('17', '23') THEN L."LineTotal" ELSE 0 END, CASE WHEN L."ObjType" IN ('17', '23') THEN L."Base" ELSE 0 END, CASE WHEN L."ObjType" IN ('13', '14-') THEN L."LineTotal" ELSE 0 END, CASE WHEN L."ObjType" IN ('18', '19-') AND pValAchat = 'Y' THEN L."LineTotal" ELSE 0 END, 0, 0 FROM "TMP_LIGNES" L
  WHERE L."ObjType" NOT IN ('17', '23') OR EXISTS (SELECT 1 FROM "@IXVINOR_MARGES_PARAMS" P WHERE P."U_Dossier" = pDossier AND CAST(P."U_DocType" AS VARCHAR(10)) = L."ObjType" AND P."U_DocEntry" = L."DocEntry")
UNION ALL SELECT 'ZZ-ACT', 0, 0, 0, 0, COALESCE(T2."U_IXVINOR_Effectif", 0) * COALESCE(T2."U_IXVINOR_Taux", 0), 0 FROM OCLG T2 WHERE T2."U_IXVINOR_Dossier" = pDossier AND CASE WHEN T2."Closed" = 'Y' THEN pValActClot ELSE pValActCour END = 'Y'
UNION ALL SELECT 'ZZ-ACT', 0, 0, 0, 0, 0, CASE WHEN pValFrais = 'Y' THEN T3."U_Prix" ELSE 0 END FROM "@IXVINOR_FRAIS" T3 WHERE T3."U_Dossier" = pDossier;
/* --SQL DESC AREA-- */
DELETE FROM "SDONE_Marge" WHERE "Dossier" = pDossier;
INSERT INTO "SDONE_Marge" SELECT pDossier, COALESCE(NULLIF("SpecificRegr", ''), 'ZZ-#N/A'), pRegMethod, SUM("PreCa"), SUM("PreBase"), SUM("PostCA"), SUM("PostAchat"), SUM("PostTemps"), SUM("PostFrais") FROM "TMP_MARGE" GROUP BY COALESCE(NULLIF("SpecificRegr", ''), 'ZZ-#N/A');
/* Time margin detail (RegrMeth D followed by the method): the activities counted above under the grouping value of the order line each is linked to (ZZ-ACT when none), billable hours x FactuHT and hours x rate, and those order lines (theoretical). */
DELETE FROM "TMP_MARGE";
INSERT INTO "TMP_MARGE" SELECT CASE WHEN T1."LineNum" IS NULL THEN 'ZZ-ACT' ELSE T1."Regr" END, 0, 0,
  CASE WHEN COALESCE(T2."U_IXVINOR_Facturabl", 'Y') = 'Y' THEN COALESCE(T2."U_IXVINOR_Effectif", 0) * COALESCE(T2."U_IXVINOR_FactuHT", 0) ELSE 0 END, COALESCE(T2."U_IXVINOR_Effectif", 0) * COALESCE(T2."U_IXVINOR_Taux", 0), 0, 0
  FROM OCLG T2 LEFT JOIN ORDR T0 ON T2."U_IXVINOR_LinkedObj" = '17' AND CAST(T0."DocNum" AS VARCHAR(20)) = T2."U_IXVINOR_LinkedOrder" LEFT JOIN "TMP_LIGNES" T1 ON T1."ObjType" = '17' AND T1."DocEntry" = T0."DocEntry" AND T1."LineNum" = T2."U_IXVINOR_LinkOrdrL" WHERE T2."U_IXVINOR_Dossier" = pDossier AND CASE WHEN T2."Closed" = 'Y' THEN pValActClot ELSE pValActCour END = 'Y';
INSERT INTO "TMP_MARGE" SELECT T1."Regr", T1."LineTotal", T1."Base", 0, 0, 0, 0 FROM ORDR T0 INNER JOIN "TMP_LIGNES" T1 ON T1."ObjType" = '17' AND T1."DocEntry" = T0."DocEntry"
  WHERE EXISTS (SELECT 1 FROM OCLG T2 WHERE T2."U_IXVINOR_Dossier" = pDossier AND T2."U_IXVINOR_LinkedObj" = '17' AND T2."U_IXVINOR_LinkedOrder" = CAST(T0."DocNum" AS VARCHAR(20)) AND T2."U_IXVINOR_LinkOrdrL" = T1."LineNum" AND CASE WHEN T2."Closed" = 'Y' THEN pValActClot ELSE pValActCour END = 'Y');
INSERT INTO "SDONE_Marge" SELECT pDossier, COALESCE(NULLIF("SpecificRegr", ''), 'ZZ-#N/A'), CONCAT('D', pRegMethod), SUM("PreCa"), SUM("PreBase"), SUM("PostCA"), SUM("PostAchat"), 0, 0 FROM "TMP_MARGE" GROUP BY COALESCE(NULLIF("SpecificRegr", ''), 'ZZ-#N/A');
DROP TEMPORARY TABLE "TMP_MARGE", "TMP_LIGNES";
END
