CREATE PROCEDURE "IXVINOR_SDOne_Marge"(pdossier VARCHAR(50))
LANGUAGE plpgsql AS $$
BEGIN
  -- Margins of the case on the sales orders or quotations chosen for it (@IXVINOR_MARGES_PARAMS), one row per group of the
  -- chosen method (item, supplier code or name, project, profit centre, item group, or the specific field of the settings):
  -- sales, purchase base and time base of the lines, margin and its rate, written to SDONE_Marge.
  DROP TABLE IF EXISTS tmp_marge;
  CREATE TEMP TABLE tmp_marge (regroupement VARCHAR(254), specificregr VARCHAR(254), vente NUMERIC(19,6), achat NUMERIC(19,6), temps NUMERIC(19,6));
  INSERT INTO tmp_marge
  SELECT CASE p.u_type WHEN 'Four' THEN l.u_ixvinor_four WHEN 'FrnName' THEN l.u_ixvinor_fourname WHEN 'Projet' THEN l.project
              WHEN 'Profit' THEN l.ocrcode WHEN 'GrpArt' THEN CAST(i.itmsgrpcod AS VARCHAR(20)) WHEN 'Spec' THEN d.specificregr ELSE l.itemcode END,
         CASE WHEN p.u_type = 'Spec' THEN d.specificregr END,
         l.linetotal, l.quantity * COALESCE(l.u_ixvinor_baseachat, 0), l.quantity * COALESCE(l.u_ixvinor_basetime, 0)
  FROM "@ixvinor_marges_params" p
  INNER JOIN ixvinor_getdossiersdoc(pdossier) d ON d.objtype = CAST(p.u_doctype AS VARCHAR(20)) AND CAST(d.docentry AS VARCHAR(20)) = CAST(p.u_docentry AS VARCHAR(20))
  INNER JOIN (SELECT '17' AS t, docentry, linenum, itemcode, quantity, linetotal, project, ocrcode, u_ixvinor_four, u_ixvinor_fourname, u_ixvinor_baseachat, u_ixvinor_basetime FROM rdr1
              UNION ALL
              SELECT '23', docentry, linenum, itemcode, quantity, linetotal, project, ocrcode, u_ixvinor_four, u_ixvinor_fourname, u_ixvinor_baseachat, u_ixvinor_basetime FROM qut1) l
    ON l.t = d.objtype AND l.docentry = d.docentry AND l.linenum = d.linenum
  LEFT JOIN oitm i ON i.itemcode = l.itemcode
  WHERE p.u_dossier = pdossier;
--SQL DESC AREA--
  DELETE FROM sdone_marge WHERE dossier = pdossier;
  INSERT INTO sdone_marge (dossier, regroupement, description, vente, achat, temps, marge, taux)
  SELECT pdossier, t.regroupement, MAX(t.specificregr), SUM(t.vente), SUM(t.achat), SUM(t.temps), SUM(t.vente) - SUM(t.achat) - SUM(t.temps),
         CASE WHEN SUM(t.vente) <> 0 THEN (SUM(t.vente) - SUM(t.achat) - SUM(t.temps)) * 100 / SUM(t.vente) ELSE 0 END
  FROM tmp_marge t GROUP BY t.regroupement;
END $$
