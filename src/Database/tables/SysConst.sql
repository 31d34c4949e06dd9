CREATE TABLE SysConst (
  ConvertIdx INT NOT NULL,
  ConstValue INT NOT NULL,
  Language0 VARCHAR(200) NOT NULL DEFAULT '',
  PRIMARY KEY (ConvertIdx, ConstValue)
);
