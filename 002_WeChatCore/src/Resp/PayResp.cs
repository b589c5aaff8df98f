/*
 * Payment result with no fields of its own; everything comes from BaseResp.
 */
namespace WeChat.Core.Resp
{
    public class PayResp:BaseResp
    {
    }
}
