/*
 * Authorization result carrying the temporary code, the echoed state and the client's language and
 * country, on top of the shared BaseResp fields.
 */
namespace WeChat.Core.Resp
{
    /// <summary>
    /// Result values 0, -4 and -2 match ERR_OK, ERR_AUTH_DENIED and ERR_USER_CANCEL in ErrCode.
    /// </summary>
    public class AuthorizationResp : BaseResp
    {
        /*
         * 返回码
         * 0   成功
         * -4  用户拒绝授权
         * -2  用户取消
         */
        public int Result { get; set; }

        /*
         * 
         * 授权请求后所返回的授权临时票据
         */
        public string Code { get; set; }

        /**
         *
         * 第三方程序发送时用来标识其请求的唯一性的标志，由第三方程序调用sendReq时传入，由微信终端回传，state字符串长度不能超过1K
         */
        public string State { get; set; }


        /**
         * 微信客户端当前语言
         */
        public string Lang { get; set; }


        /**
         * 微信客户端当前国家信息
         */
        public string Country { get; set; }
    }
}
