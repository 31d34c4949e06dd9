-- The truck part of an order (SvcOrderTruck, kept under its OrderBillID) under the name and key the code's SQL uses.
CREATE VIEW SvcTruckBill AS SELECT OrderTruckID AS TruckBillID, TruckCode FROM SvcOrderTruck;
