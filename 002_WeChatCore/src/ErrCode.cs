/*
 * Result codes used by BaseResp.ErrCode and SubscribeMessageResponse.errcode; zero is success and
 * every other member is negative.
 */
namespace WeChat.Core
{
    public enum ErrCode
    {

        /** 正常返回 */
        ERR_OK = 0,

        /** 一般错误 */
        ERR_COMM = -1,

        /** 用户取消操作 */
        ERR_USER_CANCEL = -2,

        /** 发送失败 */
        ERR_SENT_FAILED = -3,

        /** 认证失败 */
        ERR_AUTH_DENIED = -4,

        /** 不支持 */
        ERR_UNSUPPORT = -5


    }
}
