-- Schema of a declarant's database psi/<id>.mdb and of its template Templates/psi.mdb.
-- The .mdb files are SQLite databases (read through the Jet stand-ins in stubs/). Declared types
-- give the .NET types Jet gave: TEXT(n) String, LONGTEXT String, INT Int32, SMALLINT Int16,
-- YESNO Boolean (stored -1/0), CURRENCY and DECIMAL Decimal, DOUBLE Double, DATETIME DateTime.
-- Text compares without case, as in Jet. Column order matters: rows are read by position.

CREATE TABLE ReturnHeaders (
  ReturnNumber INT NOT NULL,
  ReturnPeriod TEXT(12) COLLATE NOCASE,
  ReturnFlow TEXT(2) COLLATE NOCASE,
  ReturnType TEXT(2) COLLATE NOCASE,
  ReturnCategory TEXT(2) COLLATE NOCASE,
  ReferenceReturn INT,
  DocumentID TEXT(35) COLLATE NOCASE,
  IsCorrect YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  IsApproved YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  IsArchived YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  IsSent YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  SendDate DATETIME,
  SendUser TEXT(16) COLLATE NOCASE,
  SendMedium TEXT(2) COLLATE NOCASE,
  ApprovedStatus TEXT(1) COLLATE NOCASE,
  IsFirstReturn YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  IsLastReturn YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  ValuesInEuro YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  LastItemNumber INT,
  LineCount INT,
  AggregatedLineCount INT,
  UnitsTotal DECIMAL(18,4),
  NetMassTotal DECIMAL(18,4),
  InvoiceTotal CURRENCY,
  StatisticalTotal CURRENCY,
  IsLocked YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  SequenceNumber INT,
  Info TEXT(250) COLLATE NOCASE,
  PRIMARY KEY (ReturnNumber)
);

CREATE TABLE ReturnLines (
  ReturnNumber INT NOT NULL,
  LineNumber INT NOT NULL,
  AggregatedLineNumber INT,
  IsValid YESNO,
  DeclarantReference TEXT(14) COLLATE NOCASE,
  "Procedure" TEXT(5) COLLATE NOCASE,
  PartnerVat TEXT(22) COLLATE NOCASE,
  PartnerCountry TEXT(4) COLLATE NOCASE,
  OriginCountry TEXT(3) COLLATE NOCASE,
  TransactionCodeA TEXT(2) COLLATE NOCASE,
  TransactionCodeB TEXT(2) COLLATE NOCASE,
  TransportMode TEXT(2) COLLATE NOCASE,
  Port TEXT(4) COLLATE NOCASE,
  Region TEXT(4) COLLATE NOCASE,
  DeliveryTerms TEXT(6) COLLATE NOCASE,
  DeliveryFreeText TEXT(70) COLLATE NOCASE,
  LocationId TEXT(2) COLLATE NOCASE,
  LocationDescription TEXT(35) COLLATE NOCASE,
  PsiGoodsCode TEXT(25) COLLATE NOCASE,
  CN8Code TEXT(16) COLLATE NOCASE,
  AdditionalCode TEXT(4) COLLATE NOCASE,
  GoodsDescription TEXT(140) COLLATE NOCASE,
  UnitQualifier TEXT(6) COLLATE NOCASE,
  SupplementaryUnits DECIMAL(18,4),
  NetMass DECIMAL(18,4),
  Formula TEXT(25) COLLATE NOCASE,
  CurrencyCodeForeign TEXT(3) COLLATE NOCASE,
  InvoiceValueForeign CURRENCY,
  InvoiceValue CURRENCY,
  StatisticalValueForeign CURRENCY,
  StatisticalValue CURRENCY,
  NumberOfConsignments INT,
  ChangeDate DATETIME,
  ChangeUser TEXT(16) COLLATE NOCASE,
  IsLocked YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  SequenceNumber INT,
  ServiceCode TEXT(7) COLLATE NOCASE,
  PRIMARY KEY (ReturnNumber, LineNumber)
);
-- The index ADO's Seek uses as "LineNumber" (index names are unique per file: <table>_<index>).
CREATE UNIQUE INDEX ReturnLines_LineNumber ON ReturnLines (ReturnNumber, LineNumber);

CREATE TABLE AggregatedLines (
  ReturnNumber INT NOT NULL,
  LineNumber INT NOT NULL,
  AggregatedLineNumber INT,
  IsValid YESNO,
  DeclarantReference TEXT(14) COLLATE NOCASE,
  "Procedure" TEXT(5) COLLATE NOCASE,
  PartnerVat TEXT(22) COLLATE NOCASE,
  PartnerCountry TEXT(4) COLLATE NOCASE,
  OriginCountry TEXT(3) COLLATE NOCASE,
  TransactionCodeA TEXT(2) COLLATE NOCASE,
  TransactionCodeB TEXT(2) COLLATE NOCASE,
  TransportMode TEXT(2) COLLATE NOCASE,
  Port TEXT(4) COLLATE NOCASE,
  Region TEXT(4) COLLATE NOCASE,
  DeliveryTerms TEXT(6) COLLATE NOCASE,
  DeliveryFreeText TEXT(70) COLLATE NOCASE,
  LocationId TEXT(2) COLLATE NOCASE,
  LocationDescription TEXT(35) COLLATE NOCASE,
  PsiGoodsCode TEXT(25) COLLATE NOCASE,
  CN8Code TEXT(16) COLLATE NOCASE,
  AdditionalCode TEXT(4) COLLATE NOCASE,
  GoodsDescription TEXT(140) COLLATE NOCASE,
  UnitQualifier TEXT(6) COLLATE NOCASE,
  SupplementaryUnits DECIMAL(18,4),
  NetMass DECIMAL(18,4),
  Formula TEXT(25) COLLATE NOCASE,
  CurrencyCodeForeign TEXT(3) COLLATE NOCASE,
  InvoiceValueForeign CURRENCY,
  InvoiceValue CURRENCY,
  StatisticalValueForeign CURRENCY,
  StatisticalValue CURRENCY,
  NumberOfConsignments INT,
  ChangeDate DATETIME,
  ChangeUser TEXT(16) COLLATE NOCASE,
  IsLocked YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  SequenceNumber INT,
  ServiceCode TEXT(7) COLLATE NOCASE,
  PRIMARY KEY (ReturnNumber, LineNumber)
);
CREATE UNIQUE INDEX AggregatedLines_LineNumber ON AggregatedLines (ReturnNumber, LineNumber);

CREATE TABLE LineModels (
  IsValid YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  ReturnFlow TEXT(2) COLLATE NOCASE,
  ModelName TEXT(255) COLLATE NOCASE NOT NULL,
  DeclarantReference TEXT(14) COLLATE NOCASE,
  "Procedure" TEXT(5) COLLATE NOCASE,
  PartnerVat TEXT(22) COLLATE NOCASE,
  PartnerCountry TEXT(4) COLLATE NOCASE,
  OriginCountry TEXT(3) COLLATE NOCASE,
  TransactionCodeA TEXT(2) COLLATE NOCASE,
  TransactionCodeB TEXT(2) COLLATE NOCASE,
  TransportMode TEXT(2) COLLATE NOCASE,
  Port TEXT(4) COLLATE NOCASE,
  Region TEXT(4) COLLATE NOCASE,
  DeliveryTerms TEXT(6) COLLATE NOCASE,
  DeliveryFreeText TEXT(70) COLLATE NOCASE,
  LocationId TEXT(2) COLLATE NOCASE,
  LocationDescription TEXT(35) COLLATE NOCASE,
  PsiGoodsCode TEXT(25) COLLATE NOCASE,
  CN8Code TEXT(16) COLLATE NOCASE,
  AdditionalCode TEXT(4) COLLATE NOCASE,
  GoodsDescription TEXT(140) COLLATE NOCASE,
  SupplementaryUnits DECIMAL(18,4),
  NetMass DECIMAL(18,4),
  Formula TEXT(25) COLLATE NOCASE,
  CurrencyCodeForeign TEXT(3) COLLATE NOCASE,
  InvoiceValueForeign CURRENCY,
  InvoiceValue CURRENCY,
  StatisticalValueForeign CURRENCY,
  StatisticalValue CURRENCY,
  NumberOfConsignments INT,
  Description TEXT(255) COLLATE NOCASE,
  IsLocked YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  SequenceNumber INT,
  ServiceCode TEXT(7) COLLATE NOCASE,
  PRIMARY KEY (IsValid, ReturnFlow, ModelName)
);

CREATE TABLE MinMaxRanges (
  CN8Code TEXT(16) COLLATE NOCASE NOT NULL,
  MinUnitValue DECIMAL(18,4),
  MaxUnitValue DECIMAL(18,4),
  MinNetMassValue DECIMAL(18,4),
  MaxNetMassValue DECIMAL(18,4),
  MinUnitNetMass DECIMAL(18,4),
  MaxUnitNetMass DECIMAL(18,4),
  IsLocked YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  SequenceNumber INT,
  PRIMARY KEY (CN8Code)
);

CREATE TABLE NetMassFactors (
  IsValid YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  FactorName TEXT(255) COLLATE NOCASE NOT NULL,
  UnitQualifier TEXT(6) COLLATE NOCASE,
  Factor DECIMAL(18,4),
  Description TEXT(255) COLLATE NOCASE,
  IsLocked YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  SequenceNumber INT,
  PRIMARY KEY (IsValid, FactorName)
);

CREATE TABLE PsiGoodsCodes (
  IsValid YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  PsiGoodsCode TEXT(25) COLLATE NOCASE NOT NULL,
  CN8Code TEXT(16) COLLATE NOCASE,
  AdditionalCode TEXT(4) COLLATE NOCASE,
  FactorName TEXT(255) COLLATE NOCASE,
  GoodsDescription TEXT(140) COLLATE NOCASE,
  NeedsValidation YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  IsLocked YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  SequenceNumber INT,
  PRIMARY KEY (IsValid, PsiGoodsCode)
);

CREATE TABLE PsiPartners (
  IsValid YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  PartnerVat TEXT(22) COLLATE NOCASE NOT NULL,
  PartnerName TEXT(255) COLLATE NOCASE,
  IsLocked YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  SequenceNumber INT,
  PRIMARY KEY (IsValid, PartnerVat)
);

CREATE TABLE StatisticalFormulas (
  IsValid YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  FormulaName TEXT(25) COLLATE NOCASE NOT NULL,
  Formula LONGTEXT COLLATE NOCASE,
  Description TEXT(255) COLLATE NOCASE,
  IsLocked YESNO NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  SequenceNumber INT,
  PRIMARY KEY (IsValid, FormulaName)
);
