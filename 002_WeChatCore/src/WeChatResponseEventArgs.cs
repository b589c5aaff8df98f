/*
 * Generic event payload holding one response, with T limited to BaseResp or its subtypes.
 */
using System;
using WeChat.Core.Resp;

namespace WeChat.Core
{
    public class WeChatResponseEventArgs<T> : EventArgs where T : BaseResp
    {
        public T Resp { get; set; }

        public WeChatResponseEventArgs(T resp)
        {
            Resp=resp;
        }
    }
}
