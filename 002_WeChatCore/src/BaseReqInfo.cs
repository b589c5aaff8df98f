/*
 * Request info carried by GetMessageFromWX, holding only the user's OpenId.
 */
namespace WeChat.Core
{
    public class BaseReqInfo
    {
        public string OpenId { get; set; }
    }
}
