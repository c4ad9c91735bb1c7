DELETE FROM "@IXVINOR_SD_IMPR"
INSERT INTO "@IXVINOR_SD_IMPR" ("Code", "Name", "U_RptFile", "U_ParamFile", "U_MenuName", "U_FormType", "U_IsMenu", "U_Ordre", "U_Active", "U_UseActiveX") VALUES ('1', '1', 'ListeDossiers.rpt', 'ListeDossiers.txt', 'Liste des dossiers', '', 'Y', 1, 'Y', 'N')
INSERT INTO "@IXVINOR_SD_IMPR" ("Code", "Name", "U_RptFile", "U_ParamFile", "U_MenuName", "U_FormType", "U_IsMenu", "U_Ordre", "U_Active", "U_UseActiveX") VALUES ('2', '2', 'FicheDossier.rpt', '', 'Fiche dossier', 'IXVINOR_Dossier', 'N', 2, 'Y', 'N')
