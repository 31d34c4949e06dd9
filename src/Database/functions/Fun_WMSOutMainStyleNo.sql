-- The style numbers of an outbound notice's items (WMSOutPreItem), distinct and comma-separated.
DELIMITER //
CREATE FUNCTION Fun_WMSOutMainStyleNo(lOutPreMainID INT) RETURNS VARCHAR(2000)
READS SQL DATA
BEGIN
  RETURN (SELECT GROUP_CONCAT(DISTINCT OutPreItemStyleNo ORDER BY OutPreItemStyleNo SEPARATOR ',') FROM WMSOutPreItem WHERE OutPreMainID = lOutPreMainID AND OutPreItemStyleNo <> '');
END //
DELIMITER ;
