-- Driver trips (API.TMSCarBill, API.TMSCarBillItem, API.TMSCarBillStatus, API.TMSTransAdd).
INSERT INTO SysEDIOpMTType (EDIOpTypeIdx, EDIOpMethod, MTEDINote) VALUES
 (251, 'API.TMSCarBill', '司机运单列表'),
 (252, 'API.TMSCarBillItem', '司机运单明细'),
 (253, 'API.TMSCarBillStatus', '司机运单状态'),
 (254, 'API.TMSTransAdd', '司机跟踪登记');

-- List 8000000: the statuses of a car bill (TrkCarBill.CarBillStatus), as the trip jobs step them.
INSERT INTO SysConst (ListIdx, ConvertIdx, ConstValue, Language0, ValidFlag) VALUES
 (8000000, 8000000, 5, '调度受理', 1),
 (8000000, 8000000, 30, '已安排', 1),
 (8000000, 8000000, 50, '在途', 1),
 (8000000, 8000000, 80, '已到达', 1),
 (8000000, 8000000, 200, '已完成', 1);
