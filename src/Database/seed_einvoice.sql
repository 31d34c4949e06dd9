-- E-invoicing: the methods that talk to the e-invoicing platform, whose stand-in
-- (stubs/Partners/EInvoicePlatform.vb) listens on 127.0.0.1:8681. The platform's methods take the
-- request id (a GUID) the code appends to MTSendURL. ZT.PushInvoice posts to the same stand-in.
INSERT INTO SysEDIOpMTType (EDIOpTypeIdx, EDIOpMethod, MTSendURL, MTEDINote) VALUES
 (331, 'baiwang.output.invoice.issue', 'http://127.0.0.1:8681/baiwang.output.invoice.issue?request_id=', '电子发票开具'),
 (332, 'baiwang.output.format.create', 'http://127.0.0.1:8681/baiwang.output.format.create?request_id=', '电子发票版式文件'),
 (333, 'baiwang.output.redinvoice.add', 'http://127.0.0.1:8681/baiwang.output.redinvoice.add?request_id=', '红字确认单申请'),
 (334, 'baiwang.input.invoice.queryinvoicepool', 'http://127.0.0.1:8681/baiwang.input.invoice.queryinvoicepool?request_id=', '进项发票查询'),
 (335, 'ZT.PushInvoice', 'http://127.0.0.1:8681/ZT.PushInvoice', '推送发票信息');

-- The seller: the company's own account object 0791, with its tax number. Its name is the fixed
-- customer name the order push sends (seed_tms_exchange.sql).
INSERT INTO MTObject (ObjectNo, ObjectNameC, TaxCode, RMBBankName, RMBBankCode, EMail3) VALUES
 ('0791', '演示货主集团', '91310000MA0000791X', '示例银行上海分行', '6222000000000791', '上海市示例路1号');

-- Transport tool types of the transport-service detail (SysConst 7000302).
INSERT IGNORE INTO SysConst (ConvertIdx, ConstValue, Language0) VALUES
 (7000302, 1, '公路运输'), (7000302, 2, '铁路运输'), (7000302, 3, '水路运输'), (7000302, 4, '航空运输');

-- Goods and service codes of the fee names printed on invoices.
INSERT INTO SysBillingConfiguration (NameNo, Name, Code) VALUES
 ('运输费', '运输服务', '3010101020100000000'),
 ('仓储费', '仓储服务', '3040407000000000000'),
 ('国际运费', '国际货物运输代理服务', '3040802010200000000');
