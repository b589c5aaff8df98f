/*
 * Input to SubscribeMessage: a scene enum value and a template id.
 */
using WeChat.Core.Enums;

namespace WeChat.Core.Req
{
    public class SubscribeMessageReq
    {
        public SubscribeMessageScene Scene { get; set; }
        public string TemplateId { get; set; }
    }
}
