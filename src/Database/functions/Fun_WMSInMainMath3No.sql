-- The Match3 numbers of an inbound's items (WMSInItem), distinct and comma-separated.
DELIMITER //
CREATE FUNCTION Fun_WMSInMainMath3No(lInMainID INT) RETURNS VARCHAR(2000)
READS SQL DATA
BEGIN
  RETURN (SELECT GROUP_CONCAT(DISTINCT InItemMatch3No ORDER BY InItemMatch3No SEPARATOR ',') FROM WMSInItem WHERE InMainID = lInMainID AND InItemMatch3No <> '');
END //
DELIMITER ;
