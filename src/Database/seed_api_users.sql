-- Mini-program user and driver jobs (API.CodeLogin ... API.DeleteImg).
-- API.CodeLogin posts to WeChat's jscode2session; here the stand-in in stubs/Partners (WxJsCode2Session) on 127.0.0.1:8631.
INSERT INTO SysEDIOpMTType (EDIOpTypeIdx, EDIOpMethod, MTSendURL, MTEDINote) VALUES
 (201, 'API.CodeLogin', 'http://127.0.0.1:8631/sns/jscode2session', '小程序登录'),
 (202, 'API.GetPhoneNumber', '', '小程序获取手机号'),
 (203, 'API.AddUser', '', '小程序新增用户'),
 (204, 'API.GetUser', '', '小程序获取用户'),
 (205, 'API.UpUser', '', '小程序修改用户'),
 (206, 'API.DriverAdd', '', '小程序新增车牌'),
 (207, 'API.DriverInfo', '', '小程序车牌列表'),
 (208, 'API.DriverDelete', '', '小程序删除车牌'),
 (209, 'API.UpImage', '', '小程序上传图片'),
 (210, 'API.DeleteImg', '', '小程序删除图片');

-- 10215: URL prefix of the uploads (returned as ImgPath, kept in MP_User.IDPhoto); 10216: the folder they are written to.
INSERT INTO SysSystemValue (SystemValueID, SystemValue, SystemValueNote) VALUES
 (10215, 'http://127.0.0.1:8630/MPUpload/', '小程序上传图片URL前缀'),
 (10216, '/tmp/FennozaMPUpload/', '小程序上传图片目录');
