/*
 * Common fields inherited by every response type in WeChat.Core.Resp.
 */
namespace WeChat.Core.Resp
{
    public class BaseResp
    {
        public ErrCode ErrCode { get; set; }
        public string ErrStr { get; set; }
        public string OpenId { get; set; }
        public string Transaction { get; set; }
    }
}
