-- The Match5 numbers of an outbound notice's items (WMSOutPreItem), distinct and comma-separated.
DELIMITER //
CREATE FUNCTION Fun_WMSOutMainMath5No(lOutPreMainID INT) RETURNS VARCHAR(2000)
READS SQL DATA
BEGIN
  RETURN (SELECT GROUP_CONCAT(DISTINCT OutPreItemMatch5No ORDER BY OutPreItemMatch5No SEPARATOR ',') FROM WMSOutPreItem WHERE OutPreMainID = lOutPreMainID AND OutPreItemMatch5No <> '');
END //
DELIMITER ;
