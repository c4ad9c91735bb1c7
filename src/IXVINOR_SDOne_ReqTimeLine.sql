CREATE FUNCTION "IXVINOR_SDOne_ReqTimeLine"(pdossier VARCHAR(50))
RETURNS TABLE("Date" DATE, "Type" VARCHAR(50), "Reference" VARCHAR(50), "Description" VARCHAR(254))
LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  -- The time line of a case: its documents, activities and tasks by date.
  RETURN QUERY
  SELECT CAST(u.d AS DATE), CAST(u.t AS VARCHAR(50)), CAST(u.r AS VARCHAR(50)), CAST(u.x AS VARCHAR(254)) FROM (
    SELECT v.docdate AS d, CONCAT('Document ', v.objtype) AS t, CAST(v.docnum AS VARCHAR(50)) AS r, CAST(v.cardname AS VARCHAR(254)) AS x
      FROM ixvinor_listedoc_dossier v WHERE v.u_ixvinor_dossier = pdossier
    UNION ALL
    SELECT a.recontact, 'Activité', CAST(a.clgcode AS VARCHAR(50)), CAST(a.details AS VARCHAR(254)) FROM oclg a WHERE a.u_ixvinor_dossier = pdossier
    UNION ALL
    SELECT s.u_debdate, 'Tâche', CAST(s.code AS VARCHAR(50)), CAST(s.u_shortdesc AS VARCHAR(254)) FROM "@ixvinor_suivitache" s WHERE s.u_dossier = pdossier) u
  ORDER BY 1;
END $$
