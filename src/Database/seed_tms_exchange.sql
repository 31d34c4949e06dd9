-- TMS exchange between AWCargoWebHS and AWCargoWebZT. Loaded into both databases.
-- The pushes post to the example host of the other side: HS on 127.0.0.1:8660, ZT on 127.0.0.1:8661.
INSERT INTO SysEDIOpMTType (EDIOpTypeIdx, EDIOpMethod, MTSendURL, MTSendParaOther, MTSendParaData, MTEDINote) VALUES
 (301, 'TMS.OrderBill', 'http://127.0.0.1:8660/', 'method=TMS.OrderBillReceive', 'data_content', '订单推送(ZT→HS)'),
 (302, 'TMS.OrderBillReceive', '', '', '', '订单接收(HS)'),
 (303, 'TMS.CarBill', 'http://127.0.0.1:8661/', 'method=TMS.CarBillReceive', 'data_content', '车次推送(HS→ZT)'),
 (304, 'TMS.CarBillReceive', '', '', '', '车次接收(ZT)'),
 (305, 'TMS.CarBillDep', '', '', '', '发车状态复制(HS→ZT)'),
 (306, 'TMS.CarBillDepReceive', '', '', '', '发车返回接收(ZT)'),
 (307, 'TMS.CarBillArrive', 'http://127.0.0.1:8661/', 'method=TMS.CarBillArriveReceive', 'data_content', '到站推送(HS→ZT)'),
 (308, 'TMS.CarBillArriveReceive', '', '', '', '到站接收(ZT)'),
 (309, 'TMS.CarBillSign', '', '', '', '签收状态复制(HS→ZT)'),
 (310, 'TMS.OrderFee', '', '', '', '费用复制(HS→ZT)'),
 (311, 'TMS.OrderPic', '', '', '', '图片复制(HS→ZT)');

-- Maintain types modConvert is given by these jobs (AWSysBase.SysConst.MaintainTypeConstants):
-- field 0 the table, 1 the number column, 3 the name column
INSERT IGNORE INTO SysMaintainField (MTType, FieldIdx, FieldName) VALUES
 (1, 0, 'MTCarrier'), (1, 1, 'CarrierNo'), (1, 3, 'CarrierNameC'),
 (2, 0, 'MTDepartment'), (2, 1, 'DepartmentNo'), (2, 3, 'DepartmentNameC'),
 (3, 0, 'MTFeeSort'), (3, 1, 'FeeSortNo'), (3, 3, 'FeeSortNameC'),
 (4, 0, 'MTCity'), (4, 1, 'CityNo'), (4, 3, 'CityNameC'),
 (5, 0, 'MTLine'), (5, 1, 'LineNo'), (5, 3, 'LineNameC'),
 (7, 0, 'MTFeeSort'), (7, 1, 'FeeSortNo'), (7, 3, 'FeeSortNameC'),
 (8, 0, 'MTLine'), (8, 1, 'LineNo'), (8, 3, 'LineNameC'),
 (9, 0, 'MTCity'), (9, 1, 'CityNo'), (9, 3, 'CityNameC'),
 (14, 0, 'MTObject'), (14, 1, 'ObjectNo'), (14, 3, 'ObjectNameC'),
 (15, 0, 'MTDepartment'), (15, 1, 'DepartmentNo'), (15, 3, 'DepartmentNameC'),
 (16, 0, 'MTShipper'), (16, 1, 'ShipperNo'), (16, 3, 'ShipperNameC');

-- The partners under the names the pushes send: the customer 0791 of the car-bill pushes is the
-- order push's fixed customer name (its row is in seed_einvoice.sql), the carrier group its fixed
-- department, the sample carrier the car-bill push's fixed carrier and department.
INSERT INTO MTDepartment (DepartmentNo, DepartmentNameC) VALUES ('D-SL', '示例承运集团'), ('D-YL', '样例承运商');
INSERT INTO MTCarrier (CarrierNo, CarrierNameC) VALUES ('C-YL', '样例承运商');
INSERT INTO MTShipper (ShipperNo, ShipperNameC) VALUES ('S-01', '示例发货人');
INSERT INTO MTFeeSort (FeeSortNo, FeeSortNameC) VALUES ('F-01', '干线运费');
INSERT INTO MTCity (CityNo, CityNameC) VALUES ('NB', '宁波'), ('SH', '上海');
INSERT INTO MTLine (LineNo, LineNameC) VALUES ('L-01', '宁波-上海');
