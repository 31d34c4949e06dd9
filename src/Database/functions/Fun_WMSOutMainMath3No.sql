-- The Match3 numbers of an outbound notice's items (WMSOutPreItem), distinct and comma-separated.
DELIMITER //
CREATE FUNCTION Fun_WMSOutMainMath3No(lOutPreMainID INT) RETURNS VARCHAR(2000)
READS SQL DATA
BEGIN
  RETURN (SELECT GROUP_CONCAT(DISTINCT OutPreItemMatch3No ORDER BY OutPreItemMatch3No SEPARATOR ',') FROM WMSOutPreItem WHERE OutPreMainID = lOutPreMainID AND OutPreItemMatch3No <> '');
END //
DELIMITER ;
