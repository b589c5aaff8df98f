/*
 * Event payload holding one SubscribeMessageResp, the same shape as
 * WeChatResponseEventArgs<SubscribeMessageResp>.
 */
using System;
using WeChat.Core.Resp;

namespace WeChat.Core
{
    public class MessageSubscribedEventArgs : EventArgs
    {
        public SubscribeMessageResp Resp { get; set; }

        public MessageSubscribedEventArgs(SubscribeMessageResp resp)
        {
            Resp=resp;
        }
    }
}
