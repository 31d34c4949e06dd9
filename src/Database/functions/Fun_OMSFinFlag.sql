-- 1 when the OMS order (OMSLSOrder) has orders (SvcOrderBill.OMSLSOrderID) and all of them are finished (OverFlag=1), else 0.
DELIMITER //
CREATE FUNCTION Fun_OMSFinFlag(lOMSLSOrderID INT) RETURNS INT
READS SQL DATA
BEGIN
  RETURN (SELECT CASE WHEN COUNT(*) > 0 AND SUM(OverFlag = 0) = 0 THEN 1 ELSE 0 END FROM SvcOrderBill WHERE OMSLSOrderID = lOMSLSOrderID);
END //
DELIMITER ;
