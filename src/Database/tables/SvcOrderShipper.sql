CREATE TABLE SvcOrderShipper (
  OrderBillID INT NOT NULL PRIMARY KEY,
  ConsigneeNo VARCHAR(100) NOT NULL DEFAULT '',
  Consignee VARCHAR(100) NOT NULL DEFAULT '',
  ShipperPersonNo VARCHAR(100) NOT NULL DEFAULT '',
  ActShipperNo VARCHAR(100) NOT NULL DEFAULT '',
  Shippertel VARCHAR(100) NOT NULL DEFAULT '',
  ShipperFax VARCHAR(100) NOT NULL DEFAULT '',
  Shipper VARCHAR(100) NOT NULL DEFAULT '',
  ActConsigneeNo VARCHAR(100) NOT NULL DEFAULT '',
  ConsigneeTel VARCHAR(100) NOT NULL DEFAULT '',
  ConsigneeTax VARCHAR(100) NOT NULL DEFAULT '',
  ShipperNo VARCHAR(100) NOT NULL DEFAULT '',
  ConsigneePerson VARCHAR(100) NOT NULL DEFAULT '',
  OrderShipperID INT AS (OrderBillID) VIRTUAL -- the order's parts are rows keyed by its OrderBillID
);
