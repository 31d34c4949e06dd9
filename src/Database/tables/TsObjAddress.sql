-- Addresses of a customer or warehouse (ObjectNo); AddressType is a set of bits, bit 0 the loading address.
CREATE TABLE TsObjAddress (
  ObjAddressID INT AUTO_INCREMENT PRIMARY KEY,
  ObjectNo VARCHAR(100) NOT NULL DEFAULT '',
  AddressType INT NOT NULL DEFAULT 0,
  Address VARCHAR(500) NOT NULL DEFAULT '',
  Contactor VARCHAR(100) NOT NULL DEFAULT '',
  Tel VARCHAR(100) NOT NULL DEFAULT '',
  Fax VARCHAR(100) NOT NULL DEFAULT '',
  ProvinceNo VARCHAR(100) NOT NULL DEFAULT '',
  CityNo VARCHAR(100) NOT NULL DEFAULT '',
  AreaNo VARCHAR(100) NOT NULL DEFAULT ''
);
