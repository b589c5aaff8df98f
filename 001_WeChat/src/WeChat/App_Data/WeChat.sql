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
('SH01', N'上海浦东服务中心', N'上海市浦东新区世纪大道4号', 31.2352, 121.5058, 2, N'电池更换'),
('SH02', N'上海徐汇服务中心', N'上海市徐汇区漕溪北路5号', 31.1940, 121.4370, 2, N'电池更换');
GO
