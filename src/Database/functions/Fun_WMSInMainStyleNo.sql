-- The style numbers of an inbound's items (WMSInItem), distinct and comma-separated.
DELIMITER //
CREATE FUNCTION Fun_WMSInMainStyleNo(lInMainID INT) RETURNS VARCHAR(2000)
READS SQL DATA
BEGIN
  RETURN (SELECT GROUP_CONCAT(DISTINCT InItemStyleNo ORDER BY InItemStyleNo SEPARATOR ',') FROM WMSInItem WHERE InMainID = lInMainID AND InItemStyleNo <> '');
END //
DELIMITER ;
