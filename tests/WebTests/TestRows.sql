-- The rows the web tests need, loaded into the started database before the first page is opened (Browser).
-- A service centre without a main business, nearest to oCustBeijing001.
INSERT INTO WC_SERVICE_CENTER (ce_code, ce_desc, cb_address, CE_GPS_LAT, CE_GPS_LNG, ce_belong_city, main) VALUES
('BJ03', N'北京西城服务点', N'北京市西城区西单北大街3号', 39.9138, 116.3787, 1, N'');
-- rows for the customer pages: a bound customer, the last locations of two customers (in the platform
-- coordinates, one nearest the Shanghai Xuhui centre, one nearest the Beijing centre without main)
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
-- rows for send_msg
INSERT INTO WC_CUSTOMER (CU_WECHAT_ID, CU_NICKNAME, CU_MOBILE_NO) VALUES ('oCustSend0001', N'李四', '13800000001');
-- rows for the staff pages: staff whose password is pass1234 (in the form Password_Encrypt_ASC
-- reads, lock01 is locked out and mail01 asks for its password until refused, by the tests), a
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
('oVip0001', N'<i>好的</i>', '2026-01-01 08:59'),
('oGen0001', N'屏幕碎了', '2026-01-02 09:00'), ('oGen0001', N'发错了', '2026-01-02 09:01'),
('oGen0002', N'保修多久?', '2026-01-02 09:02'), ('oGen0002', N'重复的留言', '2026-01-02 09:03'),
('oGen0003', N'留言三', '2026-01-02 09:04'), ('oGen0004', N'留言四', '2026-01-02 09:05'),
('oGen0005', N'留言五', '2026-01-02 09:06'), ('oGen0006', N'留言六', '2026-01-02 09:07');
