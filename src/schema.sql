-- The tables the library's jobs use, in their plainest working form.
-- utf8mb4 throughout; flags are TINYINT, money and amounts DECIMAL.

CREATE TABLE MaxIDByComputer (
  ComputerID INT NOT NULL,
  ForIDType INT NOT NULL DEFAULT 0,
  MaxID INT NOT NULL DEFAULT 0,
  PRIMARY KEY (ComputerID, ForIDType)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE CashOutOrderTransaction (
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  PRIMARY KEY (TransactionID, ComputerID)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE ExpenseOrderTransaction (
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  PRIMARY KEY (TransactionID, ComputerID)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE ErrorLog (
  ErrorID INT NOT NULL AUTO_INCREMENT,
  ErrorMessage TEXT NULL,
  ErrorTime DATETIME NULL,
  PRIMARY KEY (ErrorID)
) DEFAULT CHARSET=utf8mb4;
