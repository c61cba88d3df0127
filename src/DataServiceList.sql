-- The remote service table (UTS_Core DataServiceListTable), one row a registered machine.
CREATE TABLE IF NOT EXISTS DataServiceList (
  ServiceID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  LicenseID VARCHAR(255),
  VendorName VARCHAR(255),
  ExpirationDate VARCHAR(255),
  OSName VARCHAR(255),
  ServerName VARCHAR(255),
  OSVersion VARCHAR(255),
  TerminalAlias VARCHAR(255),
  MAC VARCHAR(255),
  CPUID VARCHAR(255),
  DsVersion VARCHAR(255),
  USVersion VARCHAR(255),
  GroupName VARCHAR(255),
  Roles VARCHAR(255),
  FirstRegisterTime DATETIME,
  LastAuthenedTime DATETIME
);
