-- Tables of the real-time sale summary, with the default settings rows. Safe to load again.
CREATE TABLE IF NOT EXISTS ProductLevel (
  ProductLevelID INT PRIMARY KEY,
  ProductLevelName VARCHAR(100) NOT NULL,
  TargetSale DECIMAL(18,2) NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS Sale (
  SaleID INT AUTO_INCREMENT PRIMARY KEY,
  ProductLevelID INT NOT NULL REFERENCES ProductLevel (ProductLevelID),
  SaleDateTime DATETIME NOT NULL,
  Amount DECIMAL(18,2) NOT NULL,
  KEY (SaleDateTime)
);
CREATE TABLE IF NOT EXISTS FormatSetting (
  FormatID INT PRIMARY KEY,
  CultureString VARCHAR(20) NOT NULL,
  CurrencyFormat VARCHAR(50) NOT NULL
);
CREATE TABLE IF NOT EXISTS ReportSetting (
  ReportSettingID INT PRIMARY KEY,
  NoOfColumnForDisplaySaleDay INT NOT NULL,
  DisplayForm INT NOT NULL
);
INSERT IGNORE INTO FormatSetting VALUES (1, 'en-US', '#,##0.00');
INSERT IGNORE INTO ReportSetting VALUES (1, 7, 0);
