-- WeChat database: tables, procedures, function and reference rows used by the web application.
-- T-SQL for Microsoft SQL Server; run in an empty database. Batches are separated by GO.

CREATE TABLE wc_system (
    SY_EXPORT_PATH nvarchar(200) NULL,
    SY_SMTP nvarchar(100) NULL,
    SY_SMTP_PWD nvarchar(100) NULL,
    SY_SEND_MAIL_USER_EMAIL nvarchar(100) NULL,
    sy_password_period int NOT NULL DEFAULT 0
);

CREATE TABLE wc_user (
    ur_user_id varchar(50) NOT NULL PRIMARY KEY,
    ur_name nvarchar(50) NOT NULL,
    ur_password nvarchar(200) NOT NULL,
    ur_email nvarchar(100) NULL,
    ur_type varchar(10) NOT NULL,          -- '0': all functions; otherwise UGF_ID of WC_USER_GROUP_FUN
    ur_active bit NOT NULL DEFAULT 1,
    ur_online bit NOT NULL DEFAULT 0,
    ur_need_change_password bit NOT NULL DEFAULT 0,
    UR_LAST_LOGIN_TIME datetime NULL,
    UR_LAST_ACTIVE_DATE datetime NULL,     -- set when an administrator activates the account again
    UR_PASSWORD_LAST_UPDATE datetime NULL
);

CREATE TABLE wc_function (
    fn_code varchar(20) NOT NULL PRIMARY KEY,
    fn_group nvarchar(50) NOT NULL,
    fn_desc nvarchar(100) NOT NULL,
    fn_file_location nvarchar(200) NOT NULL
);

CREATE TABLE WC_USER_GROUP_FUN (
    UGF_ID varchar(10) NOT NULL,
    UGF_FN_CODE varchar(20) NOT NULL,
    PRIMARY KEY (UGF_ID, UGF_FN_CODE)
);

CREATE TABLE WC_TRACE_LOG (
    TL_ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TL_FUNCTION varchar(50) NOT NULL,
    TL_USER_ID varchar(50) NULL,
    TL_IP varchar(50) NULL,
    TL_SUCCESS bit NOT NULL,
    TL_REMARK nvarchar(500) NULL,
    TL_CREATE_DATE datetime NOT NULL DEFAULT (getdate())
);

CREATE TABLE WC_STATUS (
    ST_FIELD varchar(30) NOT NULL,
    ST_CODE varchar(10) NOT NULL,
    ST_DESC nvarchar(100) NOT NULL,
    PRIMARY KEY (ST_FIELD, ST_CODE)
);

-- Customers of the service account; members have a card number.
CREATE TABLE WC_CUSTOMER (
    CU_WECHAT_ID varchar(50) NOT NULL PRIMARY KEY,
    CU_NICKNAME nvarchar(100) NULL,
    CU_NAME nvarchar(50) NULL,
    CU_MOBILE_NO varchar(20) NULL,
    CU_CARD_NO varchar(50) NULL,
    CU_LAST_REPLY_TIME datetime NULL,
    CU_CREATE_DATE datetime NOT NULL DEFAULT (getdate())
);

-- The last location a customer sent (the platform's coordinates).
CREATE TABLE WC_CUSTOMER_LOCATION (
    CL_WECHAT_ID varchar(50) NOT NULL PRIMARY KEY,
    CL_LATITUDE float NOT NULL,
    CL_LONGITUDE float NOT NULL,
    CL_UPDATE_DATE datetime NOT NULL DEFAULT (getdate())
);

CREATE TABLE WC_CUSTOMER_MESSAGE (
    CM_ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CM_WECHAT_ID varchar(50) NOT NULL,
    CM_CONTENT nvarchar(2000) NULL,
    CM_RECEIVE_DATE datetime NOT NULL DEFAULT (getdate()),
    CM_TYPE varchar(10) NULL,              -- WC_STATUS code of field CM_TYPE
    CM_IS_KEY_MSG bit NOT NULL DEFAULT 0,
    CM_REPLY_CONTENT nvarchar(2000) NULL,
    CM_REPLY_DATE datetime NULL,
    CM_REPLY_USER_ID varchar(50) NULL
);

-- AR_TYPE: P, O, S or N (see news_list).
CREATE TABLE WC_ARTICLE (
    AR_KEY int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AR_TYPE char(1) NOT NULL,
    AR_TITLE nvarchar(200) NOT NULL,
    AR_CONTENT nvarchar(max) NULL,
    AR_LOGO_URL nvarchar(500) NULL,
    AR_OTHER_URL nvarchar(500) NULL,
    AR_ADD_DATE datetime NOT NULL DEFAULT (getdate())
);

CREATE TABLE WC_ARTICLE_IMAGE (
    AI_KEY int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AI_UPLOAD_NAME nvarchar(200) NOT NULL,
    AI_NAME varchar(100) NOT NULL,
    AI_UPLOAD_DATE datetime NOT NULL,
    AI_UPLOAD_USER varchar(50) NULL
);

CREATE TABLE WC_CITY (
    ct_id int NOT NULL PRIMARY KEY,
    city nvarchar(50) NOT NULL
);

-- Service centres; one whose main is empty is not offered to customers.
CREATE TABLE WC_SERVICE_CENTER (
    ce_code varchar(20) NOT NULL PRIMARY KEY,
    ce_desc nvarchar(100) NOT NULL,
    cb_address nvarchar(200) NOT NULL,
    CE_GPS_LAT float NOT NULL,
    CE_GPS_LNG float NOT NULL,
    ce_belong_city int NOT NULL,
    main nvarchar(100) NULL
);
GO

CREATE FUNCTION dbo.fn_getlocaldate() RETURNS datetime
AS
BEGIN
    RETURN GETDATE();
END
GO

-- Adds the trace row. @result is '1' once the id has asked for its password more than three
-- times between @begin_time and @end_time, else '0'.
CREATE PROCEDURE pr_trace_log_add
    @TL_FUNCTION varchar(50),
    @TL_USER_ID varchar(50),
    @TL_IP varchar(50),
    @TL_SUCCESS bit,
    @TL_REMARK nvarchar(500),
    @begin_time smalldatetime,
    @end_time smalldatetime,
    @result varchar(6) OUTPUT
AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO WC_TRACE_LOG (TL_FUNCTION, TL_USER_ID, TL_IP, TL_SUCCESS, TL_REMARK, TL_CREATE_DATE)
    VALUES (@TL_FUNCTION, @TL_USER_ID, @TL_IP, @TL_SUCCESS, @TL_REMARK, dbo.fn_getlocaldate());
    SELECT @result = CASE WHEN COUNT(*) > 3 THEN '1' ELSE '0' END FROM WC_TRACE_LOG
    WHERE TL_USER_ID = @TL_USER_ID AND TL_FUNCTION = 'FORGET PWD'
      AND TL_CREATE_DATE BETWEEN @begin_time AND @end_time;
END
GO

-- Deactivates the id; @result is '1' when the id exists (and is now inactive), else '0'.
CREATE PROCEDURE pr_user_active_edit
    @ur_user_id varchar(50),
    @result varchar(6) OUTPUT
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE wc_user SET ur_active = 0, ur_online = 0 WHERE ur_user_id = @ur_user_id;
    SELECT @result = CASE WHEN COUNT(*) > 0 THEN '1' ELSE '0' END FROM wc_user
    WHERE ur_user_id = @ur_user_id AND ur_active = 0;
END
GO

-- Binds the mobile number and name to the openid, adding the customer when new.
-- @result is 1 on success, 0 when the openid is empty.
CREATE PROCEDURE PR_REGISTER
    @CU_WECHAT_ID varchar(50),
    @CU_MOBILE_NO varchar(20),
    @CU_NAME nvarchar(50),
    @result int OUTPUT
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE WC_CUSTOMER SET CU_MOBILE_NO = @CU_MOBILE_NO, CU_NAME = @CU_NAME WHERE CU_WECHAT_ID = @CU_WECHAT_ID;
    INSERT INTO WC_CUSTOMER (CU_WECHAT_ID, CU_MOBILE_NO, CU_NAME)
    SELECT @CU_WECHAT_ID, @CU_MOBILE_NO, @CU_NAME
    WHERE @CU_WECHAT_ID <> '' AND NOT EXISTS (SELECT 1 FROM WC_CUSTOMER WHERE CU_WECHAT_ID = @CU_WECHAT_ID);
    SELECT @result = COUNT(*) FROM WC_CUSTOMER
    WHERE CU_WECHAT_ID = @CU_WECHAT_ID AND @CU_WECHAT_ID <> '' AND CU_MOBILE_NO = @CU_MOBILE_NO;
END
GO

-- Reference rows.
INSERT INTO wc_system (SY_EXPORT_PATH, SY_SMTP, SY_SMTP_PWD, SY_SEND_MAIL_USER_EMAIL, sy_password_period)
VALUES (N'files/export/', N'127.0.0.1', N'', N'wechat@company.example', 90);

INSERT INTO WC_STATUS (ST_FIELD, ST_CODE, ST_DESC) VALUES
('CM_TYPE', '01', N'咨询'),
('CM_TYPE', '02', N'投诉'),
('CM_TYPE', '03', N'建议'),
('CM_TYPE', '04', N'其他');

INSERT INTO wc_function (fn_code, fn_group, fn_desc, fn_file_location) VALUES
('WC01', N'微信', N'客户留言回复', N'common/customer_news_reply.aspx'),
('WC02', N'微信', N'客户留言回复(按客户)', N'common/customer_news_reply2.aspx'),
('WC03', N'微信', N'图片上传', N'common/upload_Image.aspx');

INSERT INTO WC_USER_GROUP_FUN (UGF_ID, UGF_FN_CODE) VALUES ('1', 'WC01'), ('1', 'WC02');

-- Staff log-in admin / admin123; ur_password holds the encoded form that
-- Password_Encrypt_ASC.get_password_ASC turns back into the password.
INSERT INTO wc_user (ur_user_id, ur_name, ur_password, ur_email, ur_type, ur_active)
VALUES ('admin', N'管理员', N'00610064006d0069006e003100320033', N'admin@company.example', '0', 1);

INSERT INTO WC_CITY (ct_id, city) VALUES (1, N'北京'), (2, N'上海');

INSERT INTO WC_SERVICE_CENTER (ce_code, ce_desc, cb_address, CE_GPS_LAT, CE_GPS_LNG, ce_belong_city, main) VALUES
('BJ01', N'北京朝阳服务中心', N'北京市朝阳区建国路1号', 39.9087, 116.4606, 1, N'电池更换'),
('BJ02', N'北京海淀服务中心', N'北京市海淀区中关村大街2号', 39.9834, 116.3162, 1, N'电池更换'),
('BJ03', N'北京西城服务点', N'北京市西城区西单北大街3号', 39.9138, 116.3787, 1, N''),
('SH01', N'上海浦东服务中心', N'上海市浦东新区世纪大道4号', 31.2352, 121.5058, 2, N'电池更换'),
('SH02', N'上海徐汇服务中心', N'上海市徐汇区漕溪北路5号', 31.1940, 121.4370, 2, N'电池更换');
GO

-- rows for the customer pages: a bound customer, two customers' last locations (the platform's
-- coordinates; one nearest the Shanghai Xuhui centre, one nearest the Beijing centre without main)
-- and eleven articles of one type (two pages of the list).
INSERT INTO WC_CUSTOMER (CU_WECHAT_ID, CU_NAME, CU_MOBILE_NO) VALUES ('oCustBound0001', N'张三', '13900000003');
INSERT INTO WC_CUSTOMER_LOCATION (CL_WECHAT_ID, CL_LATITUDE, CL_LONGITUDE) VALUES
('oCustShanghai01', 31.190, 121.426),
('oCustBeijing001', 39.907, 116.366);
INSERT INTO WC_ARTICLE (AR_TYPE, AR_TITLE, AR_CONTENT, AR_OTHER_URL) VALUES
('S', N'电池保养技巧', N'<td>充电到八成即可。</td>', N'https://www.example.com/tips/battery'),
('S', N'技巧二', N'<td>技巧二</td>', NULL), ('S', N'技巧三', N'<td>技巧三</td>', NULL),
('S', N'技巧四', N'<td>技巧四</td>', NULL), ('S', N'技巧五', N'<td>技巧五</td>', NULL),
('S', N'技巧六', N'<td>技巧六</td>', NULL), ('S', N'技巧七', N'<td>技巧七</td>', NULL),
('S', N'技巧八', N'<td>技巧八</td>', NULL), ('S', N'技巧九', N'<td>技巧九</td>', NULL),
('S', N'技巧十', N'<td>技巧十</td>', NULL), ('S', N'屏幕清洁技巧', N'<td>用软布擦拭屏幕。</td>', NULL),
('N', N'业界新闻一', N'<td>新闻</td>', NULL);
GO

-- rows for send_msg
INSERT INTO WC_CUSTOMER (CU_WECHAT_ID, CU_NICKNAME, CU_MOBILE_NO) VALUES ('oCustSend0001', N'李四', '13800000001');
GO

-- rows for the staff pages: staff whose password is pass1234 (in the form Password_Encrypt_ASC
-- reads; lock01 is locked out and mail01 asks for its password until refused, by the tests), a
-- member and six other customers with messages to reply to (two pages of each list).
INSERT INTO wc_user (ur_user_id, ur_name, ur_password, ur_email, ur_type, ur_active) VALUES
('staff01', N'王五', N'00700061007300730031003200330034', N'staff01@company.example', '1', 1),
('lock01', N'赵六', N'00700061007300730031003200330034', N'lock01@company.example', '1', 1),
('mail01', N'孙七', N'00700061007300730031003200330034', N'mail01@company.example', '1', 1);
INSERT INTO WC_CUSTOMER (CU_WECHAT_ID, CU_NICKNAME, CU_CARD_NO) VALUES ('oVip0001', N'会员甲', 'C0001'),
('oGen0001', N'客户一', NULL), ('oGen0002', N'客户二', NULL), ('oGen0003', N'客户三', NULL),
('oGen0004', N'客户四', NULL), ('oGen0005', N'客户五', NULL), ('oGen0006', N'客户六', NULL);
INSERT INTO WC_CUSTOMER_MESSAGE (CM_WECHAT_ID, CM_CONTENT, CM_RECEIVE_DATE) VALUES
('oVip0001', N'电池什么时候能换好?', '2026-01-01 09:00'), ('oVip0001', N'门店几点开门?', '2026-01-01 09:01'),
('oVip0001', N'可以上门取机吗?', '2026-01-01 09:02'), ('oVip0001', N'<b>谢谢</b>', '2026-01-01 09:03'),
('oGen0001', N'屏幕碎了', '2026-01-02 09:00'), ('oGen0001', N'发错了', '2026-01-02 09:01'),
('oGen0002', N'保修多久?', '2026-01-02 09:02'), ('oGen0002', N'重复的留言', '2026-01-02 09:03'),
('oGen0003', N'留言三', '2026-01-02 09:04'), ('oGen0004', N'留言四', '2026-01-02 09:05'),
('oGen0005', N'留言五', '2026-01-02 09:06'), ('oGen0006', N'留言六', '2026-01-02 09:07');
GO
