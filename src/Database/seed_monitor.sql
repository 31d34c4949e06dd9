-- Settings of the monitoring query jobs (API.GetMonitor ... API.WMSGoodsTransfer).

INSERT INTO SysEDIOpMTType (EDIOpTypeIdx, EDIOpMethod, MTEDINote) VALUES
 (221, 'API.GetMonitor', '小程序关联客户'),
 (222, 'API.GetMonitorObject', '小程序关联客户订单'),
 (223, 'API.OMS', '小程序OMS订单'),
 (224, 'API.OMSItem', '小程序OMS订单明细'),
 (225, 'API.FMS', '小程序FMS订单'),
 (226, 'API.FMSItem', '小程序FMS订单明细'),
 (227, 'API.TMSOrder', '小程序TMS订单'),
 (228, 'API.TMSOrderItem', '小程序TMS订单明细'),
 (229, 'API.TMSOrderPick', '小程序车辆提货'),
 (230, 'API.WMSInStock', '小程序入库单'),
 (231, 'API.WMSInStockItem', '小程序入库单明细'),
 (232, 'API.WMSOutStock', '小程序出库单'),
 (233, 'API.WMSOutStockItem', '小程序出库单明细'),
 (234, 'API.WMSOrderPic', '小程序订单图片'),
 (235, 'API.WMSStockOrder', '小程序库存(入库明细)'),
 (236, 'API.WMSStockWarehouse', '小程序库存(仓库/款号)'),
 (237, 'API.WMSGoodsTransfer', '小程序货权转移');

-- URL prefix of the order pictures (SvcOrderPic.PicPath) that API.WMSOrderPic returns.
INSERT IGNORE INTO SysSystemValue (SystemValueID, SystemValue, SystemValueNote) VALUES
 (10209, 'http://127.0.0.1/UploadFiles', 'order picture URL prefix');

-- SysConst lists the queries join: order status (StatusOrderBillType, list 8000001, the values the
-- driver trips set) and the car type of an outbound notice (OutPreMainCarType, list 900113).
INSERT INTO SysConst (ConvertIdx, ListIdx, ConstValue, Language0, ValidFlag)
SELECT v.ConvertIdx, v.ListIdx, v.ConstValue, v.Language0, 1 FROM (
  SELECT 8000001 AS ConvertIdx, 8000001 AS ListIdx, 25 AS ConstValue, '已收货' AS Language0
  UNION ALL SELECT 8000001, 8000001, 50, '已上站'
  UNION ALL SELECT 8000001, 8000001, 80, '已到达'
  UNION ALL SELECT 900113, 900113, 1, '厢式货车'
  UNION ALL SELECT 900113, 900113, 2, '平板货车') v
WHERE NOT EXISTS (SELECT 1 FROM SysConst s WHERE s.ConvertIdx = v.ConvertIdx AND s.ListIdx = v.ListIdx AND s.ConstValue = v.ConstValue);
