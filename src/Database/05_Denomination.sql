-- Currencies, their denominations, and the denominations counted in a bank-book transaction or a
-- vault (TTDenomination.clsDenomination). No job writes the masters.
CREATE TABLE IF NOT EXISTS CSH_Currency (
  CyID VARCHAR(10) PRIMARY KEY,
  CyName VARCHAR(50) NULL
);

CREATE TABLE IF NOT EXISTS CSH_DenomMaster (
  Denom_Pk INT AUTO_INCREMENT PRIMARY KEY,
  CurrID_FK VARCHAR(10) NOT NULL,
  DenomValue DECIMAL(18,2) NOT NULL,
  DenomName VARCHAR(50) NULL
);

CREATE TABLE IF NOT EXISTS CSH_AccDenom (
  Purpose VARCHAR(20) NOT NULL,
  TxnID BIGINT NOT NULL,
  OprBrID VARCHAR(50) NOT NULL,
  BusnDt DATE NOT NULL,
  Denom_Fk INT NOT NULL,
  RecdCnt INT NULL,
  IssdCnt INT NULL,
  RecdAmt DECIMAL(18,2) NULL,
  IssdAmt DECIMAL(18,2) NULL,
  TotValue DECIMAL(18,2) NULL,
  CyID VARCHAR(10) NULL,
  CrtdBy VARCHAR(50) NULL,
  CrtdDt DATETIME NULL
);

CREATE TABLE IF NOT EXISTS CSH_VaultDenom LIKE CSH_AccDenom;

DELIMITER //

-- Item i of a list of values separated by single spaces, as ExtractValue gives them.
CREATE OR REPLACE FUNCTION CSH_fNth(p_List TEXT, p_I INT) RETURNS TEXT DETERMINISTIC
  RETURN SUBSTRING_INDEX(SUBSTRING_INDEX(p_List, ' ', p_I), ' ', -1) //

CREATE OR REPLACE PROCEDURE CSH_sSelDenomXml(IN p_Purpose VARCHAR(20), IN p_TxID BIGINT, IN p_OprBrID VARCHAR(50), IN p_BusnDt DATE)
BEGIN
  SELECT Denom_Fk, RecdCnt, IssdCnt, RecdAmt, IssdAmt, TotValue, CyID FROM CSH_AccDenom
  WHERE Purpose = p_Purpose AND TxnID = p_TxID AND OprBrID = p_OprBrID AND BusnDt = p_BusnDt;
END //

CREATE OR REPLACE PROCEDURE CSH_sSelVaultDenomXml(IN p_Purpose VARCHAR(20), IN p_VaultID BIGINT, IN p_OprBrID VARCHAR(50), IN p_BusnDt DATE)
BEGIN
  SELECT Denom_Fk, RecdCnt, IssdCnt, RecdAmt, IssdAmt, TotValue, CyID FROM CSH_VaultDenom
  WHERE Purpose = p_Purpose AND TxnID = p_VaultID AND OprBrID = p_OprBrID AND BusnDt = p_BusnDt;
END //

CREATE OR REPLACE PROCEDURE CSH_sDelDenomDet(IN p_Purpose VARCHAR(20), IN p_TxID BIGINT, IN p_OprBrID VARCHAR(50), IN p_BusnDt DATE)
BEGIN
  DELETE FROM CSH_AccDenom WHERE Purpose = p_Purpose AND TxnID = p_TxID AND OprBrID = p_OprBrID AND BusnDt = p_BusnDt;
END //

-- The grid XML as rows of CSH_tDenom, one per AccDenomD element, in the column order of the
-- denomination tables; the keys are the same on every element.
CREATE OR REPLACE PROCEDURE CSH_sParseDenomXml(IN p_TxnXML LONGTEXT)
BEGIN
  CREATE OR REPLACE TEMPORARY TABLE CSH_tDenom AS
  WITH RECURSIVE seq(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM seq WHERE i < ExtractValue(p_TxnXML, 'count(//AccDenomD)'))
  SELECT ExtractValue(p_TxnXML, '//AccDenomD[1]/@Purp') AS Purpose, ExtractValue(p_TxnXML, '//AccDenomD[1]/@TxnID') AS TxnID,
         ExtractValue(p_TxnXML, '//AccDenomD[1]/@OprBrID') AS OprBrID, ExtractValue(p_TxnXML, '//AccDenomD[1]/@BusnDt') AS BusnDt,
         CSH_fNth(ExtractValue(p_TxnXML, '//AccDenomD/@Denom_Fk'), i) AS Denom_Fk, CSH_fNth(ExtractValue(p_TxnXML, '//AccDenomD/@RecdCnt'), i) AS RecdCnt,
         CSH_fNth(ExtractValue(p_TxnXML, '//AccDenomD/@IssdCnt'), i) AS IssdCnt, CSH_fNth(ExtractValue(p_TxnXML, '//AccDenomD/@RecdAmt'), i) AS RecdAmt,
         CSH_fNth(ExtractValue(p_TxnXML, '//AccDenomD/@IssdAmt'), i) AS IssdAmt, CSH_fNth(ExtractValue(p_TxnXML, '//AccDenomD/@TotValue'), i) AS TotValue,
         CSH_fNth(ExtractValue(p_TxnXML, '//AccDenomD/@CyID'), i) AS CyID,
         ExtractValue(p_TxnXML, '//AccDenomD[1]/@CrtdBy') AS CrtdBy, ExtractValue(p_TxnXML, '//AccDenomD[1]/@CrtdDt') AS CrtdDt
  FROM seq;
END //

CREATE OR REPLACE PROCEDURE CSH_sInsDenomDet(IN p_TxnXML LONGTEXT)
BEGIN
  CALL CSH_sParseDenomXml(p_TxnXML);
  INSERT INTO CSH_AccDenom SELECT * FROM CSH_tDenom;
END //

CREATE OR REPLACE PROCEDURE CSH_sInsVltDenomDet(IN p_TxnXML LONGTEXT)
BEGIN
  CALL CSH_sParseDenomXml(p_TxnXML);
  INSERT INTO CSH_VaultDenom SELECT * FROM CSH_tDenom;
END //

CREATE OR REPLACE PROCEDURE CSH_sGetDenomValues(IN p_CurrID_FK VARCHAR(10))
BEGIN
  SELECT Denom_Pk, CurrID_FK, DenomValue, DenomName FROM CSH_DenomMaster WHERE CurrID_FK = p_CurrID_FK ORDER BY DenomValue DESC;
END //

CREATE OR REPLACE PROCEDURE SAM_sGetCyID()
BEGIN
  SELECT CyID FROM CSH_Currency ORDER BY CyID;
END //

DELIMITER ;
