Imports WeChat.comm_fun
Imports System.Drawing.Color
Imports System.Data.SqlClient
Imports System.Web.Security
Imports System.Web.Security.FormsAuthentication
Imports WeChat.page_maintain
Imports System.Configuration
Imports System.Web.HttpServerUtility
Imports Password_Encrypt_ASC

Namespace WeChat
Partial Public Class login
    Inherits System.Web.UI.Page
    Public Gobj_cn As SqlConnection
#Region "Page_Init"
    ''' <summary>
    ''' Runs before Load and only calls the designer's InitializeComponent, which is empty in this
    ''' page.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        'CODEGEN: ASP.NET Web Form 设计器所必需的。
        '不要用代码编辑器修改它。
        '
        InitializeComponent()
    End Sub
#End Region
#Region "Page_Load"
    ''' <summary>
    ''' The connection is opened here, before any button Click handler runs, because ASP.NET raises
    ''' Load ahead of postback events and those handlers use Gobj_cn. After that, the page tries a
    ''' form-free login from a posted txt_UserID token, but only when the request came from an
    ''' allowed referrer.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Try
            Gobj_cn = get_cn()
            Gobj_cn.Open()

            ' The client-side wiring is set only on the first, non-postback request.
            If IsPostBack = False Then
                ' An idle session expires after 20 minutes.
                Session.Timeout = 20
                ' The submit button first runs a client script function named check; if it returns
                ' false, the browser cancels the postback.
                btn_submit.Attributes("onclick") = "javascript:return check();"
                ' Gobj_cn is the page-wide connection. Page_Load opens it on every request,
                ' RedirectLogin and the forgot-password handler read through it, and Page_Unload
                ' closes it. The forgot-password handler swaps it for a fresh connection partway
                ' through.
                txt_ID.Attributes.Add("onkeydown", "if(event.keyCode==13){ event.keyCode=9; document.getElementById('btn_submit').click();}")
                txt_pwd.Attributes.Add("onkeydown", "if(event.keyCode==13){ event.keyCode=9; document.getElementById('btn_submit').click();}")
            End If

            ' Both settings are optional. When both are empty, the token path is skipped entirely
            ' and only the typed form login can run.
            Dim strURL = ConfigurationManager.AppSettings("App_LoginURL")
            Dim strIP = ConfigurationManager.AppSettings("App_LoginIP")
            ' The referer stays "" when the header is absent, so it can never match a configured,
            ' non-empty URL or host. Trimming and lowercasing it lets the URL prefix test ignore
            ' case.
            Dim strURLRefer = ""
            If Request.ServerVariables("HTTP_REFERER") IsNot Nothing Then
                strURLRefer = Request.ServerVariables("HTTP_REFERER").Trim().ToLower()
            End If
            If String.IsNullOrEmpty(strURL) = False Or String.IsNullOrEmpty(strIP) = False Then
                ' The token is taken only from a page at the configured address (App_LoginURL) or host (App_LoginIP).
                If (String.IsNullOrEmpty(strURL) = False AndAlso strURLRefer.StartsWith(strURL.Trim().ToLower())) Or _
                   (String.IsNullOrEmpty(strIP) = False AndAlso Text.RegularExpressions.Regex.IsMatch(strURLRefer, "^https?://" & Text.RegularExpressions.Regex.Escape(strIP.Trim()) & "([:/]|$)")) Then
                    For i As Integer = 0 To Request.Form.Keys.Count - 1
                        If Request.Form.Keys(i) = "txt_UserID" Then
                            RedirectLogin(Request.Form(i))
                            Return
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' Any failure while opening the connection or handling the token writes the exception
            ' text to the response and shows a generic message. Page_Unload still attempts the
            ' close.
            Response.Write(ex.ToString)
            mesbox(Me, "操作失败,请抓取页面与管理员联系!")
        End Try
    End Sub
#End Region
#Region "RedirectLogin"
    ''' <summary>
    ''' Shared by two callers. The token path passes a non-empty UserID; the submit button passes ""
    ''' so the ID comes from txt_ID. With a token, the stored-password comparison is skipped unless
    ''' a password is also typed in.
    ''' </summary>
    Private Sub RedirectLogin(ByVal UserID As String)
        Try
            Dim pass As New Password_Encrypt_ASC.Password_Encrypt_ASC

            Dim strName As String
            If Not UserID = "" Then
                '解密获取相应的账号
                Dim userPWD = ""
                ' A token that get_password_ASC cannot process makes the method return silently,
                ' with no message and no log entry.
                Try
                    userPWD = pass.get_password_ASC(Server.UrlDecode(UserID))
                Catch ex As Exception
                    Return
                End Try
                ' The processed token is expected to look like "id/expiry", e.g. "E1001/12:30 ..."
                ' gives "E1001" and an expiry time. A value without "/" makes passArray(1) throw,
                ' and an unparseable expiry makes CDate throw; both land in the outer Catch.
                Dim passArray = Split(userPWD, "/")
                UserID = passArray(0)
                Dim GOutTime = passArray(1)
                ' An expired token logs a failed LOGIN with the token's ID as the remark, because
                ' action always records txt_ID as the user, and then asks the user to sign in
                ' again.
                If CDate(GOutTime) < Date.Now Then
                    action("LOGIN", False, UserID, Gobj_cn)
                    comm_fun.mesbox(Me, "请在APP界面重新登录，或者在此界面重新登录。")
                    Return
                End If
            End If

            ' A decoded token ID takes priority over whatever was typed into the ID box.
            If UserID.Equals("") Then
                strName = txt_ID.Text.Trim
            Else
                strName = UserID
            End If


            If strName = "" Then
                mesbox(Me, "请填写工号!") : Exit Sub
            End If

            ' A password is demanded only when the ID box is filled. On the token path with an
            ' empty ID box, this check is skipped.
            If txt_ID.Text.Trim() <> "" Then
                If txt_pwd.Text.Trim() = "" Then
                    mesbox(Me, "请填写密码!") : Exit Sub
                End If

            End If

            ' Both queries run in one round trip. The user row arrives as Tables(0) and the system
            ' settings as Tables(1), and later code relies on that order.
            Dim sb_sql As New Text.StringBuilder(256)
            sb_sql.Append("select * from wc_user where ur_user_id=@ur_user_id")
            sb_sql.Append(";select * from wc_system")
            Dim param = New List(Of SqlParameter)
            param.Add(New SqlParameter("@ur_user_id", strName))


            Dim ds As DataSet = comm_fun.GetDataSet(sb_sql.ToString(), Gobj_cn, param)
            Dim dt As DataTable = ds.Tables(0)
            Dim dt_sys As DataTable = ds.Tables(1)
            Dim dr As DataRow

            If dt.Rows.Count = 0 Then
                action("LOGIN", False, "User Not Exist", Gobj_cn)
                mesbox(Me, "登陆失败,员工工号不存在!") : Exit Sub
            Else
                dr = dt.Rows(0)
                ' ur_active is false both for accounts never activated and for accounts locked
                ' through change_active after repeated failures. A NULL in this column makes CType
                ' throw into the outer Catch.
                If CType(dr("ur_active"), Boolean) = False Then
                    Dim mesError As String = "登录密码错误超过10次或者帐号未激活。\n请联系管理员激活账号。"
                    mesbox(Me, mesError) : Exit Sub
                Else
                    '-----获取密码-----
                    Dim userPWD = ""
                    Try
                        ' The stored ur_password is passed through get_password_ASC so it can be
                        ' compared as text with the typed password. If that call fails, the user
                        ' is told to ask for a reset.
                        userPWD = pass.get_password_ASC(Trim(convert_string(dr("ur_password"))))
                    Catch ex As Exception
                        mesbox(Me, "您的密码有问题，请联系系统管理员重置您的密码，您的邮箱将会收到邮件通知。")
                        Return
                    End Try

                    ' This branch is entered on any token login, or on a form login whose typed
                    ' password matches. Worked cases: a token with a blank password box goes
                    ' straight to success. A token plus a wrong typed password reaches the
                    ' mismatch at 138. A form login with a wrong password goes to the Else at 197
                    ' instead.
                    If Not UserID.Equals("") Or txt_pwd.Text.Trim.Equals(userPWD) Then
                        If txt_pwd.Text.Trim <> "" Then
                            If userPWD <> txt_pwd.Text.Trim Then
                                action("LOGIN", False, "Password Error", Gobj_cn)
                                ' The count is capped at 10 so the "remaining tries" shown never
                                ' goes negative; e.g. 3 counted failures shows 7 left, and 12
                                ' shows 0.
                                Dim error_times As Integer = get_login_pwd_error_times(Gobj_cn)
                                If error_times > 10 Then
                                    error_times = 10
                                End If
                                Dim error_times_leave As Integer = 10 - error_times
                                Dim mesError As String = "您的登录密码输入错误，还有 " + error_times_leave.ToString() + " 次机会。\n" + "如果你忘记密码, 请点击 '忘记密码' 并通过邮箱取回密码。"
                                mesbox(Me, mesError) : Exit Sub
                            End If
                        End If

                        ' The success entry is written before the cookies, the auth ticket and the
                        ' redirect.
                        action("LOGIN", True, "", Gobj_cn)

                        Cookies.user_id = convert_string(dr("ur_user_id"))
                        Cookies.user_name = convert_string(dr("ur_name"))
                        Cookies.user_type = convert_string(dr("ur_type"))
                        Dim dr_system As DataRow = ds.Tables(1).Rows(0)
                        ' The system values are URL-encoded before being stored, so pages reading
                        ' these cookies must decode them.
                        Response.Cookies("SY_IMPORT_PATH").Value = Server.UrlEncode(convert_string(dr_system("SY_EXPORT_PATH")))
                        Response.Cookies("SY_EXPORT_PATH").Value = Server.UrlEncode(convert_string(dr_system("SY_EXPORT_PATH")))
                        Dim dr_system2 As DataRow = ds.Tables(1).Rows(0)
                        Response.Cookies("SY_SMTP").Value = Server.UrlEncode(convert_string(dr_system2("SY_SMTP")))
                        Response.Cookies("SY_SEND_MAIL_USER_EMAIL").Value = Server.UrlEncode(convert_string(dr_system2("SY_SEND_MAIL_USER_EMAIL")))

                        '-----为了速度，用户权限功能列表修改到cookie，大部分程序修改-----
                        Dim Str_Sql As String = ""
                        Dim param_fun_right = New List(Of SqlParameter)
                        ' ur_type "0" receives every row of wc_function. Any other type receives
                        ' only the function codes listed in WC_USER_GROUP_FUN under the group id
                        ' equal to its ur_type.
                        If convert_string(dr("ur_type").ToString) = "0" Then
                            Str_Sql = "select fn_group,fn_code,(fn_code+' '+fn_desc) as fn_desc,fn_file_location from wc_function"
                        Else
                            Str_Sql = "select fn_group,fn_code,(fn_code+' '+fn_desc) as fn_desc,fn_file_location from wc_function where fn_code in (select UGF_FN_CODE from WC_USER_GROUP_FUN where UGF_ID=@ugf_id)"
                            param_fun_right.Add(New SqlParameter("@ugf_id", dr("ur_type").ToString))
                        End If
                        Response.Write(Str_Sql)
                        Dim dt_fun_right As DataTable = GetDatatable(Str_Sql, Gobj_cn, param_fun_right)
                        Dim function_right = ""
                        ' Builds a comma list. Codes A01 and B02 give "A01,B02," and the trailing
                        ' comma is then cut to "A01,B02". No rows leaves "" as is.
                        For Each dr_fun_right As DataRow In dt_fun_right.Rows
                            function_right += dr_fun_right("fn_code").ToString + ","
                        Next
                        If function_right = "" Then
                            Cookies.function_right = ""
                        Else
                            Cookies.function_right = function_right.Substring(0, function_right.Length - 1)
                        End If

                        ' Issues a non-persistent forms-auth ticket for strName. The online-flag
                        ' update and the redirect to main.aspx below depend on execution
                        ' continuing past this call.
                        FormsAuthentication.RedirectFromLoginPage(strName, False)
                        ' Records the login time through the database function fn_getlocaldate and
                        ' marks the user online, keyed by strName, which is the token ID or the
                        ' typed ID.
                        Dim update_str = "update wc_user set UR_LAST_LOGIN_TIME=[dbo].[fn_getlocaldate](),ur_online=1 where ur_user_id=@ur_user_id"
                        Dim Cmd_Update As New SqlClient.SqlCommand(update_str, Gobj_cn)
                        Cmd_Update.Parameters.AddWithValue("@ur_user_id", strName)
                        Cmd_Update.ExecuteNonQuery()

                        ' A missing or empty UR_PASSWORD_LAST_UPDATE falls back to 1990-1-1, so
                        ' CDate always receives a parseable value.
                        Dim GDTM_UR_PWD_UPDATE = CDate(IIf(convert_date(dr("UR_PASSWORD_LAST_UPDATE"), "", DateType.IsOnlyDateTimeType) = "", "1990-1-1", convert_date(dr("UR_PASSWORD_LAST_UPDATE"), "", DateType.IsOnlyDateTimeType)))
                        Dim GBT_UR_CHG_PWD As Boolean = convert_to_zero(convert_string(dr("ur_need_change_password")))
                        Dim GI_SY_PWD_PERIOD As Integer = convert_to_zero(convert_string(dr_system2("sy_password_period")))

                        Cookies.IsPasswordOverdue = False
                        Cookies.IsPasswordOverdue = False
                        Response.Redirect("main.aspx")
                    Else
                        ' A form login whose password does not match is logged as a failure. This
                        ' message does not show how many tries are left.
                        action("LOGIN", False, "Password Error", Gobj_cn)
                        mesbox(Me, "密码错误, 可能是你的密码已被北京业务总控的同事或IT部门重置, 请点击 '忘记密码' 并通过邮箱取得最新之密码.如仍不能登陆系统, 请联系北京业务总控同事.") : Exit Sub
                    End If

                End If
            End If
        Catch ex As Exception
            Response.Write(ex.ToString)
            mesbox(Me, "操作失败,请抓取页面与管理员联系!")
        End Try
    End Sub
#End Region
#Region "Page_Unload"
    ''' <summary>
    ''' Exceptions from closing are swallowed. That covers a Gobj_cn left as Nothing when get_cn
    ''' failed, and a connection the forgot-password handler has already disposed.
    ''' </summary>
    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        '关闭数据库连接,释放资源
        Try
            Gobj_cn.Close()
            Gobj_cn.Dispose()
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub

#End Region

    ''' <summary>
    ''' Runs after Page_Load on a postback. It checks the verification code first, using its own
    ''' short-lived connection to log a mismatch. It then counts failures for the typed ID and, at
    ''' 10 or more, calls pr_user_active_edit before the login attempt. RedirectLogin re-reads the
    ''' user row afterwards, so any change that procedure makes to ur_active is seen there.
    ''' </summary>
    Private Sub btn_submit_Click(sender As Object, e As EventArgs) Handles btn_submit.Click
        Dim cn As SqlConnection = Nothing

        Try
            If Me.VerifyCodeControl.check_code() = False Then
                cn = get_cn()
                cn.Open()
                action("LOGIN", False, "Verify Code Error", cn)
                cn.Close()
                cn.Dispose()
                mesbox(Me, "验证码错误!") : Exit Sub
            End If
            cn = get_cn()
            cn.Open()
            Dim int_error_time As Integer = get_login_pwd_error_times(cn)
            ' Compared with >= 10, so the tenth counted failure already triggers change_active on
            ' the next submit.
            If int_error_time >= 10 Then
                change_active(cn)
            End If
            cn.Close()
            cn.Dispose()

            RedirectLogin("")

        Catch ex As Exception
            Response.Write(ex.ToString)
        Finally
            ' cn stays Nothing if get_cn threw before the first assignment; otherwise it holds the
            ' last connection created in this handler.
            CloseConnection(cn)
        End Try
    End Sub

    Private Sub btn_forget_pwd_Click(sender As Object, e As EventArgs) Handles btn_forget_pwd.Click

        Try

            If txt_ID.Text = "" Then
                mesbox(Me, "请输入员工工号") : Exit Sub
            End If

            ' The two selects return the user row first and the mail settings second, matching the
            ' Tables(0) and Tables(1) reads below.
            Dim sb_sql As String = "select ur_active,ur_name,ur_password,ur_email from wc_user where ur_user_id=@ur_user_id;" & _
                                   "select SY_SMTP_PWD,sy_smtp,sy_send_mail_user_email from wc_system"

            Dim param = New List(Of SqlParameter)
            param.Add(New SqlParameter("@ur_user_id", txt_ID.Text.Trim()))

            Dim ds As DataSet = comm_fun.GetDataSet(sb_sql.ToString(), Gobj_cn, param)
            Dim dt As DataTable = ds.Tables(0)
            Dim dt_sys As DataTable = ds.Tables(1)

            If dt.Rows.Count = 0 Then
                mesbox(Me, "员工工号不存在!") : Exit Sub
            Else
                Dim dr As DataRow = dt.Rows(0)
                Dim str_Name As String = convert_string(dr("ur_name"))
                Dim str_pwd As String = convert_string(dr("ur_password"))
                Dim str_email As String = convert_string(dr("ur_email"))
                Dim int_active As Integer = CInt(dr("ur_active"))

                '#### 规定一个账号最多只能拿三次密码 ####
                If Trim(str_email) = "" Then
                    ' The page connection is replaced by a fresh one just for the log entry, which
                    ' is then disposed. The rest of this handler uses only rows already loaded
                    ' into ds, so it no longer needs Gobj_cn.
                    CloseConnection(Gobj_cn)
                    Gobj_cn = comm_fun.get_cn()
                    Gobj_cn.Open()
                    Dim Gstr_Mesbox As String = "你的E-mail设置有问题,请联系系统管理员!"
                    action("FORGET PWD", False, Gstr_Mesbox, Gobj_cn)
                    Gobj_cn.Close()
                    Gobj_cn.Dispose()
                    mesbox(Me, Gstr_Mesbox)
                    Exit Sub
                Else
                    CloseConnection(Gobj_cn)
                    Gobj_cn = comm_fun.get_cn()
                    Gobj_cn.Open()
                    Dim Gstr_Mesbox As String = action("FORGET PWD", True, "", Gobj_cn)
                    Gobj_cn.Close()
                    Gobj_cn.Dispose()
                    ' The code treats "1" from pr_trace_log_add as the request limit being
                    ' reached, and stops before any mail is built.
                    If Gstr_Mesbox = "1" Then
                        mesbox(Me, "你已尝试按'忘记密码'三次，如果还是不能收到邮件，请发邮件到itsupport@company.example")
                        Exit Sub
                    End If
                End If



                ' An empty wc_system table makes Rows(0) throw, which the Catch writes to the
                ' response.
                Dim dr_sys As DataRow = dt_sys.Rows(0)
                Dim str_shuser As String = convert_string(dr_sys("sy_send_mail_user_email"))
                Dim str_smtp As String = convert_string(dr_sys("sy_smtp"))

                Dim pass As New Password_Encrypt_ASC.Password_Encrypt_ASC

                Dim system_name As String = "微信"
                Dim admin_email As String = SystemParameter.Admin_Email()
                Dim subject As String = "您在" & system_name & "系统中的密码"
                'email
                Dim sb As New Text.StringBuilder(1024)
                sb.AppendLine("")
                sb.Append("*-------此邮件来自").Append(system_name).AppendLine("系统自动发出, 请不要直接回复邮件 --------*")
                sb.AppendLine("")
                sb.Append("Dear ").AppendLine(str_Name)
                sb.AppendLine("")
                ' The mail body carries the stored password after it passes through
                ' get_password_ASC.
                sb.Append("  您的密码是: ").AppendLine(pass.get_password_ASC(str_pwd.Trim))
                sb.AppendLine("")

                sb.Append("  如果您有问题, 请联系").Append(system_name).Append("系统管理员: ").AppendLine(admin_email)
                sb.AppendLine("")
                sb.AppendLine("")
                sb.AppendLine("Best regards,")
                sb.AppendLine("Example Company")
                ' Stamps the message with the server's current time in yyyy-MM-dd HH:mm form.
                sb.AppendLine(Format(Now(), "yyyy-MM-dd HH:mm"))

                ' The sender is the configured sy_send_mail_user_email and the recipient is the
                ' user's ur_email.
                SendMail(str_shuser, str_email, subject, sb.ToString)
                mesbox(Me, "您的密码已发送到您的公司邮箱。")

            End If
        Catch ex As Exception
            Response.Write(ex.ToString)
        End Try
    End Sub
    '判断登录密码的错误次数
    Private Function get_login_pwd_error_times(ByVal cn As SqlConnection) As Integer
        ' Counts today's failed LOGIN entries for the raw txt_ID text, ignoring 'User Inactive'
        ' and 'Verify Code Error' remarks. The window starts at today's midnight when there is no
        ' last-active date or it lies before today. Otherwise it starts at UR_LAST_ACTIVE_DATE, so
        ' reactivation resets the count. For example, reactivated at 14:00 with failures at 09:00
        ' and 15:00 gives a count of 1.
        Dim param = New List(Of SqlParameter)
        param.Add(New SqlParameter("@ur_user_id", txt_ID.Text))
        Dim str_sql = "select ur_last_active_date from wc_user where ur_user_id=@ur_user_id"
        Dim dt_user As DataTable = GetDatatable(str_sql, cn, param)
        Dim last_active_date As String = ""
        If dt_user.Rows.Count > 0 Then
            last_active_date = convert_string(dt_user.Rows(0)("UR_LAST_ACTIVE_DATE"))
        End If
        ' Midnight of the current server day, built as text and spliced into the query as a
        ' literal.
        Dim time_day As String = Format(Now(), "yyyy-MM-dd 00:00:00")

        Dim str_get_login_count = ""
        If last_active_date = "" Then
            str_get_login_count = "select count(*) as login_count from WC_TRACE_LOG where tl_user_id=@user_id and tl_function='LOGIN' " & _
                                  "and tl_success=0 " & _
                                  "and tl_create_date>='" & time_day & "' and tl_remark not in ('User Inactive','Verify Code Error')"
        Else
            Dim tmp_last_active_date As DateTime
            tmp_last_active_date = CDate(last_active_date)
            If tmp_last_active_date < CDate(time_day) Then
                str_get_login_count = "select count(*) as login_count from WC_TRACE_LOG where tl_user_id=@user_id and tl_function='LOGIN' " & _
                                  "and tl_success=0 " & _
                                  "and tl_create_date>='" & time_day & "' and tl_remark not in ('User Inactive','Verify Code Error')"
            Else
                str_get_login_count = "select count(*) as login_count from WC_TRACE_LOG left join wc_user on tl_user_id=ur_user_id where tl_user_id=@user_id and tl_function='LOGIN' " & _
                                  "and tl_success=0 " & _
                                  "and tl_create_date>=UR_LAST_ACTIVE_DATE and tl_remark not in ('User Inactive','Verify Code Error')"
            End If
        End If

        Dim param_get_login_count = New List(Of SqlParameter)
        param_get_login_count.Add(New SqlParameter("@user_id", txt_ID.Text))
        Dim dt_login_count As DataTable = GetDatatable(str_get_login_count, cn, param_get_login_count)
        ' count(*) always returns exactly one row, so Rows(0) exists even when nothing matches;
        ' the value converts implicitly to Integer on return.
        Dim int_error_count = dt_login_count.Rows(0)("login_count")
        Return int_error_count
    End Function
    '修改用户激活状态
    Private Function change_active(ByVal cn As SqlConnection) As String
        ' Sends the trimmed typed ID to pr_user_active_edit and returns its six-character @result.
        ' btn_submit_Click ignores that return value.
        Dim bln_success As Integer = 0
        Dim remote_ip As String = Request.ServerVariables("REMOTE_ADDR")
        Dim Cmd_Check As New SqlClient.SqlCommand("pr_user_active_edit", cn)
        Cmd_Check.CommandType = CommandType.StoredProcedure
        Cmd_Check.Parameters.Add("@ur_user_id", SqlDbType.VarChar).Value = txt_ID.Text.Trim
        Cmd_Check.Parameters.Add("@result", SqlDbType.VarChar, 6).Direction = ParameterDirection.Output
        Cmd_Check.ExecuteNonQuery()
        Dim str_result As String = Cmd_Check.Parameters("@result").Value
        Return str_result
    End Function
    '跟踪日志
    Private Function action(ByVal str_type As String, ByVal bln_success As Boolean, ByVal str_remark As String, ByVal cn As SqlConnection) As String
        ' Every trace entry records txt_ID, not the token ID, along with the client address and
        ' success as 0 or 1. The remark carries the detail that get_login_pwd_error_times filters
        ' on.
        Dim int_success As Integer = 0
        Dim remote_ip As String = Request.ServerVariables("REMOTE_ADDR")
        Dim Cmd_Check As New SqlClient.SqlCommand("pr_trace_log_add", cn)
        Cmd_Check.CommandType = CommandType.StoredProcedure
        Cmd_Check.Parameters.Add("@TL_FUNCTION", SqlDbType.VarChar).Value = str_type
        Cmd_Check.Parameters.Add("@TL_USER_ID", SqlDbType.VarChar).Value = txt_ID.Text.Trim
        Cmd_Check.Parameters.Add("@TL_IP", SqlDbType.VarChar).Value = remote_ip
        If bln_success Then
            int_success = 1
        End If
        Cmd_Check.Parameters.Add("@TL_SUCCESS", SqlDbType.VarChar).Value = int_success
        Cmd_Check.Parameters.Add("@TL_REMARK", SqlDbType.VarChar).Value = str_remark


        '输入密码错误次数
        Dim begin_time As DateTime
        Dim end_time As DateTime
        ' Both bounds are built from the server date as text in the current culture and parsed
        ' back with CDate under that same culture. Together they span 00:00:00 to 23:59:59 of
        ' today.
        begin_time = CDate(DateTime.Now.ToShortDateString & " 00:00:00")
        end_time = CDate(DateTime.Now.ToShortDateString & " 23:59:59")

        Cmd_Check.Parameters.Add("@begin_time", SqlDbType.SmallDateTime).Value = begin_time
        Cmd_Check.Parameters.Add("@end_time", SqlDbType.SmallDateTime).Value = end_time


        ' The procedure's six-character output is what the forgot-password handler compares with
        ' "1".
        Cmd_Check.Parameters.Add("@result", SqlDbType.VarChar, 6).Direction = ParameterDirection.Output
        Cmd_Check.ExecuteNonQuery()
        Dim str_result As String = Cmd_Check.Parameters("@result").Value
        Return str_result
    End Function
    '检查是否有登录权限
    Private Function check_function(ByVal cn As SqlConnection) As Boolean
        ' Returns true when the typed ID has at least one row in E_PAYROLL_USER_FUNCTION. Any
        ' error writes the exception text and returns false.
        Try
            Dim param = New List(Of SqlParameter)
            param.Add(New SqlParameter("@user_id", txt_ID.Text))
            Dim str_sql = "select count(*) as fun_count from E_PAYROLL_USER_FUNCTION where uf_user_id=@user_id"
            Dim dt_check As DataTable = GetDatatable(str_sql, cn, param)
            Dim int_fun_count As Integer = CInt(dt_check.Rows(0)("fun_count"))
            If int_fun_count = 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Response.Write(ex.ToString)
            Return False
        End Try
    End Function
End Class
End Namespace
