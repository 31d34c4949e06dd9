-- WMS exchange: the methods of modWMSIn, modWMSOut and modWMSOutSource, and the settings they read.
-- The outsourcing side (WMS.OS*) runs on AWCargoWebHS (host port 8700), the warehouse side on AWCargoWebZT
-- (port 8701); each push posts to the other side's host, which answers with the receive named in MTSendParaOther.
INSERT INTO SysEDIOpMTType (EDIOpTypeIdx, EDIOpMethod, MTSendURL, MTSendParaOther, MTSendParaData, MTEDINote) VALUES
 (401, 'WMS.ImpOBLIn', '', '', '', '导入入库订单'),
 (402, 'WMS.ExpReceived', 'http://127.0.0.1:8700/', 'method=WMS.OSImpReceived', 'data_content', '推送入库完成'),
 (403, 'WMS.OrderImpPic', '', '', '', '导入订单照片'),
 (404, 'WMS.ImpOBLOut', '', '', '', '导入出库订单'),
 (405, 'WMS.ExpReleased', 'http://127.0.0.1:8700/', 'method=WMS.OSImpReleased', 'data_content', '推送出库完成'),
 (406, 'WMS.ImpOBLInOut', '', '', '', '导入SAP货物移动'),
 (407, 'WMS.OSImpReceived', '', '', '', '导入收货'),
 (408, 'WMS.OSExpOBLIn', 'http://127.0.0.1:8701/', 'method=WMS.ImpOBLIn', 'data_content', '推送入库订单'),
 (409, 'WMS.OSImpReleased', '', '', '', '导入出库'),
 (410, 'WMS.OSExpOBLOut', 'http://127.0.0.1:8701/', 'method=WMS.ImpOBLOut', 'data_content', '推送出库订单');

-- Picture download folder (SubHTTPDownPic).
INSERT IGNORE INTO SysSystemValue (SystemValueID, SystemValue, SystemValueNote) VALUES
 (10210, '/tmp/', 'folder of downloaded pictures');
-- Maintain types of modConvert used by these modules: companies, warehouses, carriers and terminals are
-- MTObject rows, contactors and users MTEmployee rows.
INSERT IGNORE INTO SysMaintainField (MTType, FieldIdx, FieldName) VALUES
 (10, 0, 'MTObject'), (10, 1, 'ObjectNo'), (10, 3, 'ObjectNameC'),
 (11, 0, 'MTEmployee'), (11, 1, 'EmployeeNo'), (11, 3, 'EmployeeNameC'),
 (101, 0, 'MTObject'), (101, 1, 'ObjectNo'), (101, 3, 'ObjectNameC'),
 (102, 0, 'MTObject'), (102, 1, 'ObjectNo'), (102, 3, 'ObjectNameC'),
 (103, 0, 'MTObject'), (103, 1, 'ObjectNo'), (103, 3, 'ObjectNameC'),
 (104, 0, 'MTEmployee'), (104, 1, 'EmployeeNo'), (104, 3, 'EmployeeNameC'),
 (105, 0, 'MTEmployee'), (105, 1, 'EmployeeNo'), (105, 3, 'EmployeeNameC'),
 (106, 0, 'MTObject'), (106, 1, 'ObjectNo'), (106, 3, 'ObjectNameC'),
 (107, 0, 'MTObject'), (107, 1, 'ObjectNo'), (107, 3, 'ObjectNameC');

-- The warehouse and the client the outsourcing pushes name in WareHouseNo and CustomerNo.
INSERT INTO MTObject (ObjectNo, ObjectNameC, FinCode) VALUES
 ('WH901', 'Example Warehouse Co.', '0001'), ('CU901', 'Sample Client Co.', '');
