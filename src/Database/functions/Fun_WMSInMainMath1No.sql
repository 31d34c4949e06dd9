-- The Match1 numbers of an inbound's items (WMSInItem), distinct and comma-separated.
DELIMITER //
CREATE FUNCTION Fun_WMSInMainMath1No(lInMainID INT) RETURNS VARCHAR(2000)
READS SQL DATA
BEGIN
  RETURN (SELECT GROUP_CONCAT(DISTINCT InItemMatch1No ORDER BY InItemMatch1No SEPARATOR ',') FROM WMSInItem WHERE InMainID = lInMainID AND InItemMatch1No <> '');
END //
DELIMITER ;
