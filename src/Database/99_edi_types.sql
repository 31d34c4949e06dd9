-- SysEDIOpMTType: one row per method EDIExecMethod dispatches. Type 100 collects the errors of the dispatch.
INSERT INTO SysEDIOpMTType (EDIOpTypeIdx, EDIOpMethod, MTEDINote) VALUES
 (100, 'EDI.Error', 'EDI调度错误');
