/*
 * Subscribe message result echoing the template id and scene, plus a confirmation flag and
 * reserved text.
 */
using WeChat.Core.Enums;

namespace WeChat.Core.Resp
{
    public class SubscribeMessageResp : BaseResp
    {
        public string TemplateId { get; set; }
        public bool IsConfirm { get; set; }
        public SubscribeMessageScene Scene { get; set; }
        public string Reserved { get; set; }
    }
}
