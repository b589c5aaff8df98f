/*
 * Wraps a PayResp for a payment event, mirroring WeChatResponseEventArgs<PayResp>.
 */
using System;
using WeChat.Core.Resp;

namespace WeChat.Core
{
    public class PaidEvenrArgs : EventArgs
    {
        public PayResp Resp { get; set; }
        public PaidEvenrArgs(PayResp resp)
        {
            Resp = resp;
        }
    }
}
