-- The Match5 numbers of an inbound's items (WMSInItem), distinct and comma-separated.
DELIMITER //
CREATE FUNCTION Fun_WMSInMainMath5No(lInMainID INT) RETURNS VARCHAR(2000)
READS SQL DATA
BEGIN
  RETURN (SELECT GROUP_CONCAT(DISTINCT InItemMatch5No ORDER BY InItemMatch5No SEPARATOR ',') FROM WMSInItem WHERE InMainID = lInMainID AND InItemMatch5No <> '');
END //
DELIMITER ;
