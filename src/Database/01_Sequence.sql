-- Sequence numbers: one row per purpose and location (TTSeqCreator).
-- The column order is read by position: Purpose, InitialVal, CurrentVal, Prefix, Sufix, IncBy,
-- Maximum, PresentYear, PresentMonth, Location, FormatDigit. CurrentVal 0: nothing issued yet.
CREATE TABLE IF NOT EXISTS SeqCreator (
  Purpose VARCHAR(50) NOT NULL,
  InitialVal INT NOT NULL,
  CurrentVal INT NOT NULL DEFAULT 0,
  Prefix VARCHAR(20) NULL,
  Sufix VARCHAR(20) NULL,
  IncBy INT NOT NULL DEFAULT 1,
  Maximum INT NULL,
  PresentYear VARCHAR(10) NULL,
  PresentMonth VARCHAR(10) NULL,
  Location VARCHAR(50) NOT NULL DEFAULT '',
  FormatDigit INT NOT NULL DEFAULT 0,
  PRIMARY KEY (Purpose, Location)
);

DELIMITER //

CREATE OR REPLACE PROCEDURE SeqInit_GetCurrentValue(IN Purpose VARCHAR(50), IN Location VARCHAR(50))
BEGIN
  SELECT s.Purpose, s.InitialVal, s.CurrentVal, s.Prefix, s.Sufix, s.IncBy, s.Maximum,
         s.PresentYear, s.PresentMonth, s.Location, s.FormatDigit
  FROM SeqCreator s WHERE s.Purpose = Purpose AND s.Location = IFNULL(Location, '');
END //

CREATE OR REPLACE PROCEDURE SeqInit_Initialize(IN Purpose VARCHAR(50), IN Initialval INT, IN IncBy INT,
  IN Maximum INT, IN Prefix VARCHAR(20), IN Sufix VARCHAR(20), IN PresentYear VARCHAR(10),
  IN PresentMonth VARCHAR(10), IN Location VARCHAR(50), IN CurrentVal INT, IN FormatDigit INT)
BEGIN
  IF EXISTS (SELECT 1 FROM SeqCreator s WHERE s.Purpose = Purpose AND s.Location = IFNULL(Location, '')) THEN
    SELECT 0;
  ELSE
    INSERT INTO SeqCreator VALUES (Purpose, Initialval, IFNULL(CurrentVal, 0), Prefix, Sufix, IncBy,
      Maximum, PresentYear, PresentMonth, IFNULL(Location, ''), IFNULL(FormatDigit, 0));
    SELECT -1;
  END IF;
END //

CREATE OR REPLACE PROCEDURE SeqInit_Update(IN Purpose VARCHAR(50), IN Initialval INT, IN IncBy INT,
  IN Maximum INT, IN Prefix VARCHAR(20), IN Sufix VARCHAR(20), IN PresentYear VARCHAR(10), IN PresentMonth VARCHAR(10))
BEGIN
  UPDATE SeqCreator s SET s.InitialVal = Initialval, s.IncBy = IncBy, s.Maximum = Maximum, s.Prefix = Prefix,
    s.Sufix = Sufix, s.PresentYear = PresentYear, s.PresentMonth = PresentMonth
  WHERE s.Purpose = Purpose;
END //

CREATE OR REPLACE PROCEDURE SeqInit_SetNextVal(IN NVal INT, IN Purpose VARCHAR(50), IN Location VARCHAR(50))
BEGIN
  UPDATE SeqCreator s SET s.CurrentVal = NVal WHERE s.Purpose = Purpose AND s.Location = IFNULL(Location, '');
END //

CREATE OR REPLACE PROCEDURE SeqInit_SetNextVal_FRW(IN NVal INT, IN Purpose VARCHAR(50), IN Location VARCHAR(50))
BEGIN
  UPDATE SeqCreator s SET s.CurrentVal = NVal WHERE s.Purpose = Purpose AND s.Location = IFNULL(Location, '');
  CALL SeqInit_GetCurrentValue(Purpose, Location);
END //

DELIMITER ;
