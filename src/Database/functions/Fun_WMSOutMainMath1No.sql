-- The Match1 numbers of an outbound notice's items (WMSOutPreItem), distinct and comma-separated.
DELIMITER //
CREATE FUNCTION Fun_WMSOutMainMath1No(lOutPreMainID INT) RETURNS VARCHAR(2000)
READS SQL DATA
BEGIN
  RETURN (SELECT GROUP_CONCAT(DISTINCT OutPreItemMatch1No ORDER BY OutPreItemMatch1No SEPARATOR ',') FROM WMSOutPreItem WHERE OutPreMainID = lOutPreMainID AND OutPreItemMatch1No <> '');
END //
DELIMITER ;
