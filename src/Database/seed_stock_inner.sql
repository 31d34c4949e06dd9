-- Stock list, material master, B2C parcels, inner EDI between the TMS and WMS sides.
-- The host of AWCargoWebHS listens on 8710, that of AWCargoWebZT on 8711; the stand-in that receives
-- the stock list (stubs/Partners/StockListServer.vb) on 8712. Inner.TMS2WMSIn is run on HS and answered
-- by ZT, Inner.WMS2TMS is run on ZT and answered by HS. The push handlers hard-code 510 and 500.
INSERT INTO SysEDIOpMTType (EDIOpTypeIdx, EDIOpMethod, MTSendURL, MTSendParaOther, MTEDINote) VALUES
 (420, 'WMS.ExpStockList', 'http://127.0.0.1:8712/', '', '客户库存推送'),
 (421, 'WMS.ImpMateril', '', '', '物料主数据导入(SAP MATMAS05)'),
 (422, 'B2C.ImpExpress', '', '', 'B2C快递单导入'),
 (423, 'Inner.WMSImpOBLIn', '', '', '内部EDI:入库计划导入'),
 (424, 'Inner.TMSImpOBL', '', '', '内部EDI:运输订单导入'),
 (510, 'Inner.TMS2WMSIn', 'http://127.0.0.1:8711/', 'method=Inner.WMSImpOBLIn', '内部EDI:TMS订单转WMS入库'),
 (500, 'Inner.WMS2TMS', 'http://127.0.0.1:8710/', 'method=Inner.TMSImpOBL', '内部EDI:WMS出库转TMS订舱');

-- Maintain types looked up by name in B2C.ImpExpress (values of AWSysBase.SysConst.MaintainTypeConstants):
-- City 6, Proince 12, TrafficArea 13. Field 0 the table, 1 the number, 3 the Chinese name.
INSERT IGNORE INTO SysMaintainField (MTType, FieldIdx, FieldName) VALUES
 (6, 0, 'MTCity'), (6, 1, 'CityNo'), (6, 3, 'CityNameC'),
 (12, 0, 'MTProvince'), (12, 1, 'ProvinceNo'), (12, 3, 'ProvinceNameC'),
 (13, 0, 'MTTrafficArea'), (13, 1, 'AreaNo'), (13, 3, 'AreaNameC');
