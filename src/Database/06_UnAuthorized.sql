-- Maker-checker (TTUnAuthorized.TTUnAuthorized): records and transactions awaiting approval, and
-- the number of approvals that a screen's records need (one where the screen has no row).
-- Keys start at 1000, so that a key read as the first column is never taken for one of the
-- one-digit codes that the callers test for.
CREATE TABLE IF NOT EXISTS SAM_ApprvLvl (
  ScrID VARCHAR(50) PRIMARY KEY,
  ApprvLvls INT NOT NULL
);

CREATE TABLE IF NOT EXISTS SAM_UnAuth (
  PkID INT AUTO_INCREMENT PRIMARY KEY,
  ScrID VARCHAR(50) NOT NULL,
  MainVal VARCHAR(100) NOT NULL,
  OprBrID VARCHAR(50) NOT NULL,
  LstDispFlds VARCHAR(1000) NULL,
  XmlStr LONGTEXT NULL,
  CrtdBy VARCHAR(50) NULL,
  CrtdDt DATETIME NULL,
  LstModBy VARCHAR(50) NULL,
  LstModDt DATETIME NULL,
  ApprvCnt INT NOT NULL DEFAULT 0,
  LstApprvdBy VARCHAR(50) NULL
) AUTO_INCREMENT = 1000;

CREATE TABLE IF NOT EXISTS SAM_UnAuthTxn (
  PkID INT AUTO_INCREMENT PRIMARY KEY,
  ScrID VARCHAR(50) NOT NULL,
  OprtnID VARCHAR(50) NOT NULL,
  SetlmntID VARCHAR(50) NULL,
  BrID VARCHAR(50) NULL,
  UIMapID VARCHAR(50) NULL,
  InsgrpID VARCHAR(50) NULL,
  BusnDT DATE NULL,
  TxnSrc VARCHAR(50) NULL,
  CrtdBy VARCHAR(50) NULL,
  CrtdDt DATETIME NULL,
  ApprvCnt INT NOT NULL DEFAULT 0,
  LstApprvdBy VARCHAR(50) NULL
) AUTO_INCREMENT = 1000;

DELIMITER //

CREATE OR REPLACE FUNCTION SAM_fApprvLvls(p_ScrID VARCHAR(50)) RETURNS INT READS SQL DATA
  RETURN IFNULL((SELECT ApprvLvls FROM SAM_ApprvLvl WHERE ScrID = p_ScrID), 1) //

-- The operation IDs of <NewDataSet><OprXML><OprtnID>..</OprtnID></OprXML>...</NewDataSet>, joined by commas.
CREATE OR REPLACE FUNCTION SAM_fOprList(p_OprtnID LONGTEXT) RETURNS TEXT DETERMINISTIC
  RETURN REPLACE(ExtractValue(p_OprtnID, '//OprtnID'), ' ', ',') //

CREATE OR REPLACE PROCEDURE SAM_sINSERTUNAUTH(IN p_ScrID VARCHAR(50), IN p_MainVal VARCHAR(100), IN p_OprBrID VARCHAR(50),
  IN p_LstDispFlds VARCHAR(1000), IN p_CrtdBy VARCHAR(50), IN p_CrtdDt DATETIME, IN p_xmlstr LONGTEXT)
BEGIN
  INSERT INTO SAM_UnAuth (ScrID, MainVal, OprBrID, LstDispFlds, XmlStr, CrtdBy, CrtdDt)
  VALUES (p_ScrID, p_MainVal, p_OprBrID, p_LstDispFlds, p_xmlstr, p_CrtdBy, p_CrtdDt);
END //

CREATE OR REPLACE PROCEDURE SAM_sUPDTUNAUTHORIZED(IN p_ScrID VARCHAR(50), IN p_MainVal VARCHAR(100), IN p_OprBrID VARCHAR(50),
  IN p_LstDispFlds VARCHAR(1000), IN p_xmlstr LONGTEXT, IN p_LstModBy VARCHAR(50), IN p_LstModDt DATETIME)
BEGIN
  UPDATE SAM_UnAuth SET LstDispFlds = p_LstDispFlds, XmlStr = p_xmlstr, LstModBy = p_LstModBy, LstModDt = p_LstModDt
  WHERE ScrID = p_ScrID AND MainVal = p_MainVal AND OprBrID = p_OprBrID;
END //

CREATE OR REPLACE PROCEDURE SAM_sDELETEUNAUTH(IN p_ScrID VARCHAR(50), IN p_MainVal VARCHAR(100), IN p_OprBrID VARCHAR(50))
BEGIN
  DELETE FROM SAM_UnAuth WHERE ScrID = p_ScrID AND MainVal = p_MainVal AND OprBrID = p_OprBrID;
END //

CREATE OR REPLACE PROCEDURE SAM_sREJECT(IN p_ScrID VARCHAR(50), IN p_MainVal VARCHAR(100), IN p_OprBrID VARCHAR(50))
BEGIN
  DELETE FROM SAM_UnAuth WHERE ScrID = p_ScrID AND MainVal = p_MainVal AND OprBrID = p_OprBrID;
END //

CREATE OR REPLACE PROCEDURE SAM_sGETUNAUTHRZD(IN p_PkID INT)
BEGIN
  IF EXISTS (SELECT 1 FROM SAM_UnAuth WHERE PkID = p_PkID) THEN
    SELECT * FROM SAM_UnAuth WHERE PkID = p_PkID;
  ELSE
    SELECT '0' AS MSG;
  END IF;
END //

CREATE OR REPLACE PROCEDURE SAM_sFETCHFRMUNAUTH(IN p_ScrID VARCHAR(50), IN p_MainVal VARCHAR(100), IN p_OprBrID VARCHAR(50))
BEGIN
  IF EXISTS (SELECT 1 FROM SAM_UnAuth WHERE ScrID = p_ScrID AND MainVal = p_MainVal AND OprBrID = p_OprBrID) THEN
    SELECT * FROM SAM_UnAuth WHERE ScrID = p_ScrID AND MainVal = p_MainVal AND OprBrID = p_OprBrID;
  ELSE
    SELECT '0' AS MSG;
  END IF;
END //

-- MSG "2" no such record, "3" the approver created it, "5" the approver gave the previous approval;
-- otherwise one more approval: "4" with the record while more are needed, "1" with the record
-- when this was the last, and the record leaves the pending table.
CREATE OR REPLACE PROCEDURE SAM_sAPPROVE(IN p_ScrID VARCHAR(50), IN p_MainVal VARCHAR(100), IN p_OprBrID VARCHAR(50),
  IN p_ApprvdBy VARCHAR(50), IN p_ApprvdDt DATETIME)
BEGIN
  DECLARE v_pk INT;
  SET v_pk = (SELECT PkID FROM SAM_UnAuth WHERE ScrID = p_ScrID AND MainVal = p_MainVal AND OprBrID = p_OprBrID LIMIT 1);
  IF v_pk IS NULL THEN
    SELECT '2' AS MSG;
  ELSEIF (SELECT CrtdBy FROM SAM_UnAuth WHERE PkID = v_pk) = p_ApprvdBy THEN
    SELECT '3' AS MSG;
  ELSEIF (SELECT LstApprvdBy FROM SAM_UnAuth WHERE PkID = v_pk) = p_ApprvdBy THEN
    SELECT '5' AS MSG;
  ELSE
    UPDATE SAM_UnAuth SET ApprvCnt = ApprvCnt + 1, LstApprvdBy = p_ApprvdBy WHERE PkID = v_pk;
    SELECT IF(ApprvCnt >= SAM_fApprvLvls(ScrID), '1', '4') AS MSG, SAM_UnAuth.* FROM SAM_UnAuth WHERE PkID = v_pk;
    DELETE FROM SAM_UnAuth WHERE PkID = v_pk AND ApprvCnt >= SAM_fApprvLvls(ScrID);
  END IF;
END //

CREATE OR REPLACE PROCEDURE SAM_sCHKAPPRV(IN p_ScrID VARCHAR(50))
BEGIN
  SELECT IF(SAM_fApprvLvls(p_ScrID) > 0, '-1', '0') AS MSG;
END //

CREATE OR REPLACE PROCEDURE SAM_sSelPenApprvLvlEnt(IN p_MnuID VARCHAR(50), IN p_MainVal VARCHAR(100), IN p_OprBrID VARCHAR(50))
BEGIN
  SELECT ApprvCnt + 1 AS PenApprvLvl FROM SAM_UnAuth WHERE ScrID = p_MnuID AND MainVal = p_MainVal AND OprBrID = p_OprBrID;
END //

CREATE OR REPLACE PROCEDURE SAM_sDeleteUnauthRecs(IN p_MnuID VARCHAR(50), IN p_MainVal VARCHAR(100))
BEGIN
  DELETE FROM SAM_UnAuth WHERE ScrID = p_MnuID AND MainVal = p_MainVal;
END //

CREATE OR REPLACE PROCEDURE SAM_sINSERTUNAUTHTXN(IN p_ScrID VARCHAR(50), IN p_OprtnID LONGTEXT, IN p_SetlmntID VARCHAR(50),
  IN p_BrID VARCHAR(50), IN p_UIMapID VARCHAR(50), IN p_InsgrpID VARCHAR(50), IN p_BusnDT DATE, IN p_TxnSrc VARCHAR(50),
  IN p_CrtdBy VARCHAR(50), IN p_CrtdDt DATETIME)
BEGIN
  INSERT INTO SAM_UnAuthTxn (ScrID, OprtnID, SetlmntID, BrID, UIMapID, InsgrpID, BusnDT, TxnSrc, CrtdBy, CrtdDt)
  WITH RECURSIVE seq(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM seq WHERE i < ExtractValue(p_OprtnID, 'count(//OprtnID)'))
  SELECT p_ScrID, SUBSTRING_INDEX(SUBSTRING_INDEX(SAM_fOprList(p_OprtnID), ',', i), ',', -1), p_SetlmntID, p_BrID,
         p_UIMapID, p_InsgrpID, p_BusnDT, p_TxnSrc, p_CrtdBy, p_CrtdDt
  FROM seq;
END //

CREATE OR REPLACE PROCEDURE SAM_sDELETEUNAUTHTXN(IN p_ScrID VARCHAR(50), IN p_OprtnID LONGTEXT, IN p_SetlmntID VARCHAR(50),
  IN p_UIMapID VARCHAR(50), IN p_InsgrpID VARCHAR(50), IN p_BrID VARCHAR(50))
BEGIN
  DELETE FROM SAM_UnAuthTxn WHERE ScrID = p_ScrID AND BrID = p_BrID AND FIND_IN_SET(OprtnID, SAM_fOprList(p_OprtnID));
END //

CREATE OR REPLACE PROCEDURE SAM_sREJECTTXN(IN p_ScrID VARCHAR(50), IN p_OprtnID LONGTEXT, IN p_SetlmntID VARCHAR(50),
  IN p_BrID VARCHAR(50), IN p_UIMapID VARCHAR(50), IN p_InsgrpID VARCHAR(50))
BEGIN
  DELETE FROM SAM_UnAuthTxn WHERE ScrID = p_ScrID AND BrID = p_BrID AND FIND_IN_SET(OprtnID, SAM_fOprList(p_OprtnID));
END //

CREATE OR REPLACE PROCEDURE SAM_sGETUNAUTHRZDTXN(IN p_PkID INT)
BEGIN
  IF EXISTS (SELECT 1 FROM SAM_UnAuthTxn WHERE PkID = p_PkID) THEN
    SELECT * FROM SAM_UnAuthTxn WHERE PkID = p_PkID;
  ELSE
    SELECT '0' AS MSG;
  END IF;
END //

-- The codes of SAM_sAPPROVE, over the listed operations.
CREATE OR REPLACE PROCEDURE SAM_sAPPROVETXN(IN p_ScrID VARCHAR(50), IN p_OprtnID LONGTEXT, IN p_SetlmntID VARCHAR(50),
  IN p_BrID VARCHAR(50), IN p_UIMapID VARCHAR(50), IN p_InsgrpID VARCHAR(50), IN p_ApprvdBy VARCHAR(50), IN p_ApprvdDt DATETIME)
BEGIN
  CREATE OR REPLACE TEMPORARY TABLE SAM_tApprvTxn AS
    SELECT PkID FROM SAM_UnAuthTxn WHERE ScrID = p_ScrID AND BrID = p_BrID AND FIND_IN_SET(OprtnID, SAM_fOprList(p_OprtnID));
  IF NOT EXISTS (SELECT 1 FROM SAM_tApprvTxn) THEN
    SELECT '2' AS MSG;
  ELSEIF EXISTS (SELECT 1 FROM SAM_UnAuthTxn WHERE PkID IN (SELECT PkID FROM SAM_tApprvTxn) AND CrtdBy = p_ApprvdBy) THEN
    SELECT '3' AS MSG;
  ELSEIF EXISTS (SELECT 1 FROM SAM_UnAuthTxn WHERE PkID IN (SELECT PkID FROM SAM_tApprvTxn) AND LstApprvdBy = p_ApprvdBy) THEN
    SELECT '5' AS MSG;
  ELSE
    UPDATE SAM_UnAuthTxn SET ApprvCnt = ApprvCnt + 1, LstApprvdBy = p_ApprvdBy WHERE PkID IN (SELECT PkID FROM SAM_tApprvTxn);
    SELECT IF(ApprvCnt >= SAM_fApprvLvls(ScrID), '1', '4') AS MSG, SAM_UnAuthTxn.* FROM SAM_UnAuthTxn
    WHERE PkID IN (SELECT PkID FROM SAM_tApprvTxn) ORDER BY PkID;
    DELETE FROM SAM_UnAuthTxn WHERE PkID IN (SELECT PkID FROM SAM_tApprvTxn) AND ApprvCnt >= SAM_fApprvLvls(ScrID);
  END IF;
END //

CREATE OR REPLACE PROCEDURE SAM_sCHKAPPRVTXN(IN p_ScrID VARCHAR(50), IN p_OprtnID LONGTEXT, IN p_SetlmntID VARCHAR(50),
  IN p_UIMapID VARCHAR(50), IN p_BrID VARCHAR(50))
BEGIN
  SELECT IF(EXISTS (SELECT 1 FROM SAM_UnAuthTxn WHERE ScrID = p_ScrID AND BrID = p_BrID
                    AND FIND_IN_SET(OprtnID, SAM_fOprList(p_OprtnID))), '-1', '0') AS MSG;
END //

CREATE OR REPLACE PROCEDURE SAM_sSelPenApprvLvl(IN p_ScrID VARCHAR(50), IN p_OprtnID LONGTEXT, IN p_SetlmntID VARCHAR(50),
  IN p_BrID VARCHAR(50), IN p_UIMapID VARCHAR(50), IN p_InsgrpID VARCHAR(50), IN p_ApprvdBy VARCHAR(50), IN p_ApprvdDt DATETIME)
BEGIN
  SELECT MAX(ApprvCnt) + 1 AS PenApprvLvl FROM SAM_UnAuthTxn
  WHERE ScrID = p_ScrID AND BrID = p_BrID AND FIND_IN_SET(OprtnID, SAM_fOprList(p_OprtnID))
  HAVING COUNT(*) > 0;
END //

DELIMITER ;
