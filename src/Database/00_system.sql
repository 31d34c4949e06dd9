-- Tables of the EDI exchange and of the system settings that SysServer and its stand-ins read.
-- The same file is loaded into AWCargoWebHS and AWCargoWebZT; @@DB@@ is the database it goes into.

CREATE TABLE SysEDIOpMTType (
  EDIOpMTTypeID INT AUTO_INCREMENT PRIMARY KEY,
  EDIOpTypeIdx INT NOT NULL,
  EDIOpMethod VARCHAR(100) NOT NULL,
  MTSendURL VARCHAR(500) NOT NULL DEFAULT '',
  MTSendParaOther VARCHAR(500) NOT NULL DEFAULT '',
  MTSendParaData VARCHAR(100) NOT NULL DEFAULT '',
  MTEDINote VARCHAR(200) NOT NULL DEFAULT '',
  MTEDIUid VARCHAR(200) NOT NULL DEFAULT ''
);

CREATE TABLE SysEDIOpMain (
  EDIOpMainID INT AUTO_INCREMENT PRIMARY KEY,
  EDIType INT NOT NULL,
  MainID INT NOT NULL DEFAULT -1,
  SubID INT NOT NULL DEFAULT -1,
  MainKey VARCHAR(100) NOT NULL DEFAULT '',
  EDIStatus INT NOT NULL DEFAULT 0,
  EDIMsg TEXT,
  EDIDate DATETIME
);

CREATE TABLE SysEDIOpHis (
  EDIOpHisID INT AUTO_INCREMENT PRIMARY KEY,
  EDIOpMainID INT NOT NULL,
  HisResult INT NOT NULL DEFAULT 0,
  HisMsg TEXT,
  HisKey1 VARCHAR(100) NOT NULL DEFAULT '',
  HisData LONGTEXT,
  HisResultData LONGTEXT,
  HisNote VARCHAR(500) NOT NULL DEFAULT '',
  HisFlag INT NOT NULL DEFAULT 0,
  HisDate DATETIME
);

CREATE TABLE MTEmployee (
  EmployeeID INT AUTO_INCREMENT PRIMARY KEY,
  EmployeeNo VARCHAR(50) NOT NULL,
  EmployeeNameC VARCHAR(100) NOT NULL DEFAULT '',
  MTCustomerNo VARCHAR(50) NOT NULL DEFAULT ''
);

-- DB_GetSystemValue
CREATE TABLE SysSystemValue (
  SystemValueID INT PRIMARY KEY,
  SystemValue VARCHAR(500) NOT NULL DEFAULT '',
  SystemValueNote VARCHAR(200) NOT NULL DEFAULT ''
);

-- LG_GetParaStr: the parameters of the operator the library runs as
CREATE TABLE SysLoginPara (
  ParaIdx INT PRIMARY KEY,
  ParaValue VARCHAR(200) NOT NULL DEFAULT ''
);

-- FL_GenerateFlowNo
CREATE TABLE SysFlowNo (
  FlowType INT PRIMARY KEY,
  FlowPrefix VARCHAR(20) NOT NULL DEFAULT '',
  FlowLength INT NOT NULL DEFAULT 6,
  FlowCurrent INT NOT NULL DEFAULT 0
);

-- MT_GetMaintainFieldName: field 0 is the table, 1 the number field, 3 the Chinese name field
CREATE TABLE SysMaintainField (
  MTType INT NOT NULL,
  FieldIdx INT NOT NULL,
  FieldName VARCHAR(100) NOT NULL,
  PRIMARY KEY (MTType, FieldIdx)
);

INSERT INTO SysSystemValue (SystemValueID, SystemValue, SystemValueNote) VALUES
 (10217, 'SYS', 'operator account of replays and imports');

INSERT INTO SysLoginPara (ParaIdx, ParaValue) VALUES
 (100, 'D01'), (101, 'SYS'), (110, 'WH01');

-- flow-number series: 1020 inbound orders, 1023 outbound orders, 1300 transport orders, 1310 car bills
INSERT INTO SysFlowNo (FlowType, FlowPrefix, FlowLength, FlowCurrent) VALUES
 (1020, 'WI', 6, 0), (1023, 'WO', 6, 0), (1300, 'OB', 6, 0), (1310, 'CL', 6, 0);

INSERT INTO MTEmployee (EmployeeNo, EmployeeNameC, MTCustomerNo) VALUES
 ('SYS', '系统操作员', 'C0001');
