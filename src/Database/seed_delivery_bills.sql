-- The customer's TMS delivery-bill API: the stand-in DeliveryBillServer on 127.0.0.1:8670
-- (stubs/Partners/DeliveryBillServer.vb). MTEDIUid is the customer's token, the one its
-- MTObject.CustomerToken carries too.
INSERT INTO SysEDIOpMTType (EDIOpTypeIdx, EDIOpMethod, MTSendURL, MTEDINote, MTEDIUid) VALUES
 (321, 'TMS.SetDeliverybill', 'http://127.0.0.1:8670/deliveryBill', '客户运单推送', 'TMS-TOKEN-8670'),
 (322, 'TMS.DleDeliverybill', 'http://127.0.0.1:8670/deliveryBill', '客户运单确认', 'TMS-TOKEN-8670'),
 (323, 'TMS.SignDeliverybill', 'http://127.0.0.1:8670/deliveryBill/sign', '客户签收数量', 'TMS-TOKEN-8670');
