-- History snapshots of table rows (TTHistory.TTHistory), and the screens that tell which table
-- and which main-value column a screen works on.
CREATE TABLE IF NOT EXISTS SAM_History (
  HistID INT AUTO_INCREMENT PRIMARY KEY,
  TblName VARCHAR(64) NOT NULL,
  MainVal VARCHAR(100) NULL,
  UserID VARCHAR(50) NULL,
  OprtnTag VARCHAR(20) NULL,
  LogDt DATETIME NULL,
  XmlStr LONGTEXT NULL,
  LnkID INT NULL
);

CREATE TABLE IF NOT EXISTS SAM_Screen (
  ScrID VARCHAR(50) NOT NULL,
  TblName VARCHAR(64) NOT NULL,
  MainValCol VARCHAR(64) NOT NULL,
  PRIMARY KEY (ScrID, TblName)
);

DELIMITER //

-- The row of P_TBLNAME whose primary key is P_PKID; no result at all when there is none.
CREATE OR REPLACE PROCEDURE SAM_STBLTOXML(IN P_TBLNAME VARCHAR(64), IN P_PKID VARCHAR(100))
BEGIN
  DECLARE v_key VARCHAR(64);
  SET v_key = (SELECT COLUMN_NAME FROM information_schema.KEY_COLUMN_USAGE
               WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = P_TBLNAME AND CONSTRAINT_NAME = 'PRIMARY' LIMIT 1);
  IF v_key IS NOT NULL THEN
    SET @hist_pk = P_PKID;
    SET @hist_sql = CONCAT('SELECT COUNT(*) INTO @hist_n FROM `', P_TBLNAME, '` WHERE `', v_key, '` = ?');
    PREPARE st FROM @hist_sql;
    EXECUTE st USING @hist_pk;
    DEALLOCATE PREPARE st;
    IF @hist_n > 0 THEN
      SET @hist_sql = CONCAT('SELECT * FROM `', P_TBLNAME, '` WHERE `', v_key, '` = ?');
      PREPARE st FROM @hist_sql;
      EXECUTE st USING @hist_pk;
      DEALLOCATE PREPARE st;
    END IF;
  END IF;
END //

CREATE OR REPLACE PROCEDURE SAM_SINSERTHIST(IN P_TBLNAME VARCHAR(64), IN P_MAINVAL VARCHAR(100), IN P_USERID VARCHAR(50),
  IN P_OPRTNTAG VARCHAR(20), IN P_LOGDT DATETIME, IN P_XMLSTR LONGTEXT, IN P_LNKID VARCHAR(20))
BEGIN
  INSERT INTO SAM_History (TblName, MainVal, UserID, OprtnTag, LogDt, XmlStr, LnkID)
  VALUES (P_TBLNAME, P_MAINVAL, P_USERID, P_OPRTNTAG, P_LOGDT, P_XMLSTR, NULLIF(P_LNKID, ''));
  SELECT LAST_INSERT_ID() AS HistID;
END //

-- The primary key of the table's row whose main-value column (from SAM_Screen) holds p_MainVal.
CREATE OR REPLACE PROCEDURE sGetPKID(IN p_ScrID VARCHAR(50), IN p_TblName VARCHAR(64), IN p_MainVal VARCHAR(100))
BEGIN
  DECLARE v_key VARCHAR(64);
  DECLARE v_col VARCHAR(64);
  SET v_col = (SELECT c.COLUMN_NAME FROM SAM_Screen s JOIN information_schema.COLUMNS c
               ON c.TABLE_SCHEMA = DATABASE() AND c.TABLE_NAME = s.TblName AND c.COLUMN_NAME = s.MainValCol
               WHERE s.ScrID = p_ScrID AND s.TblName = p_TblName);
  SET v_key = (SELECT COLUMN_NAME FROM information_schema.KEY_COLUMN_USAGE
               WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = p_TblName AND CONSTRAINT_NAME = 'PRIMARY' LIMIT 1);
  IF v_key IS NOT NULL AND v_col IS NOT NULL THEN
    SET @hist_val = p_MainVal;
    SET @hist_sql = CONCAT('SELECT `', v_key, '` FROM `', p_TblName, '` WHERE `', v_col, '` = ?');
    PREPARE st FROM @hist_sql;
    EXECUTE st USING @hist_val;
    DEALLOCATE PREPARE st;
  END IF;
END //

-- The history entry and the entries linked to it; no result at all when there is none.
CREATE OR REPLACE PROCEDURE SAM_SGETHIST(IN p_HistID INT)
BEGIN
  IF EXISTS (SELECT 1 FROM SAM_History WHERE HistID = p_HistID OR LnkID = p_HistID) THEN
    SELECT * FROM SAM_History WHERE HistID = p_HistID OR LnkID = p_HistID ORDER BY HistID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE DeleteHistory(IN p_ScrID VARCHAR(50), IN p_FromDt DATETIME, IN p_ToDt DATETIME)
BEGIN
  DELETE FROM SAM_History
  WHERE TblName IN (SELECT TblName FROM SAM_Screen WHERE ScrID = p_ScrID) AND LogDt BETWEEN p_FromDt AND p_ToDt;
END //

DELIMITER ;
