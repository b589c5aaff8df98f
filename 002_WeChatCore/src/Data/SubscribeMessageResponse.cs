/*
 * Error code and message pair, with the code typed as ErrCode.
 */
namespace WeChat.Core.Data
{
    public class SubscribeMessageResponse
    {
        public ErrCode errcode { get; set; }
        public string errmsg { get; set; }
    }
}
