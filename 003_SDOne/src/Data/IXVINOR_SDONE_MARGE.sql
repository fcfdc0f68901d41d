CREATE PROCEDURE "IXVINOR_SDOne_Marge"(IN pDossier VARCHAR(50), IN pRegMethod VARCHAR(20), IN pValAchat VARCHAR(1), IN pValActCour VARCHAR(1), IN pValActClot VARCHAR(1), IN pValFrais VARCHAR(1))
BEGIN
DROP TEMPORARY TABLE IF EXISTS "TMP_MARGE";
CREATE TEMPORARY TABLE "TMP_MARGE" ("SpecificRegr" VARCHAR(100), "PreCa" DECIMAL(21,6), "PreBase" DECIMAL(21,6), "PostCA" DECIMAL(21,6), "PostAchat" DECIMAL(21,6), "PostTemps" DECIMAL(21,6), "PostFrais" DECIMAL(21,6));
INSERT INTO "TMP_MARGE"
SELECT CASE pRegMethod WHEN 'Projet' THEN T1."Project" WHEN 'Profit' THEN T1."OcrCode" WHEN 'GrpArt' THEN CAST(I."ItmsGrpCod" AS VARCHAR(10)) WHEN 'Spec' THEN CAST('' AS VARCHAR(100)) ELSE T1."ItemCode" END AS "Regr", T1."LineTotal", T1."Quantity" * COALESCE(I."LstEvlPric", 0), 0, 0, 0, 0 FROM "RDR1" T1 LEFT JOIN OITM I ON I."ItemCode" = T1."ItemCode" WHERE T1."U_IXVINOR_Dossier" = pDossier
UNION ALL SELECT CASE pRegMethod WHEN 'Projet' THEN T1."Project" WHEN 'Profit' THEN T1."OcrCode" WHEN 'GrpArt' THEN CAST(I."ItmsGrpCod" AS VARCHAR(10)) WHEN 'Spec' THEN CAST('' AS VARCHAR(100)) ELSE T1."ItemCode" END AS "Regr", 0, 0, T1."LineTotal", 0, 0, 0 FROM "INV1" T1 LEFT JOIN OITM I ON I."ItemCode" = T1."ItemCode" WHERE T1."U_IXVINOR_Dossier" = pDossier
UNION ALL SELECT CASE pRegMethod WHEN 'Projet' THEN T1."Project" WHEN 'Profit' THEN T1."OcrCode" WHEN 'GrpArt' THEN CAST(I."ItmsGrpCod" AS VARCHAR(10)) WHEN 'Spec' THEN CAST('' AS VARCHAR(100)) ELSE T1."ItemCode" END AS "Regr", 0, 0, -T1."LineTotal", 0, 0, 0 FROM "RIN1" T1 LEFT JOIN OITM I ON I."ItemCode" = T1."ItemCode" WHERE T1."U_IXVINOR_Dossier" = pDossier
UNION ALL SELECT CASE pRegMethod WHEN 'Projet' THEN T1."Project" WHEN 'Profit' THEN T1."OcrCode" WHEN 'GrpArt' THEN CAST(I."ItmsGrpCod" AS VARCHAR(10)) WHEN 'Spec' THEN CAST('' AS VARCHAR(100)) ELSE T1."ItemCode" END AS "Regr", 0, 0, 0, CASE WHEN pValAchat = 'Y' THEN T1."LineTotal" ELSE 0 END, 0, 0 FROM "PCH1" T1 LEFT JOIN OITM I ON I."ItemCode" = T1."ItemCode" WHERE T1."U_IXVINOR_Dossier" = pDossier
UNION ALL SELECT CASE pRegMethod WHEN 'Projet' THEN T1."Project" WHEN 'Profit' THEN T1."OcrCode" WHEN 'GrpArt' THEN CAST(I."ItmsGrpCod" AS VARCHAR(10)) WHEN 'Spec' THEN CAST('' AS VARCHAR(100)) ELSE T1."ItemCode" END AS "Regr", 0, 0, 0, CASE WHEN pValAchat = 'Y' THEN -T1."LineTotal" ELSE 0 END, 0, 0 FROM "RPC1" T1 LEFT JOIN OITM I ON I."ItemCode" = T1."ItemCode" WHERE T1."U_IXVINOR_Dossier" = pDossier
UNION ALL SELECT '', 0, 0, 0, 0, COALESCE(T2."U_IXVINOR_Effectif", 0) * COALESCE(T2."U_IXVINOR_Taux", 0), 0 FROM OCLG T2 WHERE T2."U_IXVINOR_Dossier" = pDossier
UNION ALL SELECT '', 0, 0, 0, 0, 0, CASE WHEN pValFrais = 'Y' THEN T3."U_Prix" ELSE 0 END FROM "@IXVINOR_FRAIS" T3 WHERE T3."U_Dossier" = pDossier;
/* --SQL DESC AREA-- */
DELETE FROM "SDONE_Marge" WHERE "Dossier" = pDossier;
INSERT INTO "SDONE_Marge" SELECT pDossier, COALESCE("SpecificRegr", ''), pRegMethod, SUM("PreCa"), SUM("PreBase"), SUM("PostCA"), SUM("PostAchat"), SUM("PostTemps"), SUM("PostFrais") FROM "TMP_MARGE" GROUP BY "SpecificRegr";
DROP TEMPORARY TABLE "TMP_MARGE";
END
