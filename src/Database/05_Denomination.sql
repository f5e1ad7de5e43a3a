-- Currencies, their denominations, and the denominations counted in a bank-book transaction or a
-- vault (TTDenomination.clsDenomination). The library only reads the masters.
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

-- The grid XML as rows of CSH_tDenom, one per AccDenomD element, each from its own element's
-- attributes (a left-out attribute is NULL); the keys are the same on every element.
CREATE OR REPLACE PROCEDURE CSH_sParseDenomXml(IN p_TxnXML LONGTEXT)
BEGIN
  DECLARE i INT DEFAULT 1;
  CREATE OR REPLACE TEMPORARY TABLE CSH_tDenom LIKE CSH_AccDenom;
  WHILE i <= ExtractValue(p_TxnXML, 'count(//AccDenomD)') DO
    INSERT INTO CSH_tDenom VALUES (ExtractValue(p_TxnXML, '//AccDenomD[1]/@Purp'), ExtractValue(p_TxnXML, '//AccDenomD[1]/@TxnID'),
      ExtractValue(p_TxnXML, '//AccDenomD[1]/@OprBrID'), ExtractValue(p_TxnXML, '//AccDenomD[1]/@BusnDt'),
      NULLIF(ExtractValue(p_TxnXML, '//AccDenomD[$i]/@Denom_Fk'), ''), NULLIF(ExtractValue(p_TxnXML, '//AccDenomD[$i]/@RecdCnt'), ''),
      NULLIF(ExtractValue(p_TxnXML, '//AccDenomD[$i]/@IssdCnt'), ''), NULLIF(ExtractValue(p_TxnXML, '//AccDenomD[$i]/@RecdAmt'), ''),
      NULLIF(ExtractValue(p_TxnXML, '//AccDenomD[$i]/@IssdAmt'), ''), NULLIF(ExtractValue(p_TxnXML, '//AccDenomD[$i]/@TotValue'), ''),
      NULLIF(ExtractValue(p_TxnXML, '//AccDenomD[$i]/@CyID'), ''),
      ExtractValue(p_TxnXML, '//AccDenomD[1]/@CrtdBy'), ExtractValue(p_TxnXML, '//AccDenomD[1]/@CrtdDt'));
    SET i = i + 1;
  END WHILE;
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
