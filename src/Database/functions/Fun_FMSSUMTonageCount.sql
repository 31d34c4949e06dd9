-- The weight of the orders (SvcOrderBill.OMSLSOrderID) of an OMS order, summed (0 when it has none).
DELIMITER //
CREATE FUNCTION Fun_FMSSUMTonageCount(lOMSLSOrderID INT) RETURNS DECIMAL(18,4)
READS SQL DATA
BEGIN
  RETURN (SELECT IFNULL(SUM(SvcOrderQuantity.WeightCount), 0) FROM SvcOrderBill JOIN SvcOrderQuantity ON SvcOrderBill.OrderQuantityID = SvcOrderQuantity.OrderQuantityID WHERE SvcOrderBill.OMSLSOrderID = lOMSLSOrderID);
END //
DELIMITER ;
