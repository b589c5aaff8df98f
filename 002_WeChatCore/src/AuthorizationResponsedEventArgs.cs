/*
 * Event payload that wraps one AuthorizationResp, built by passing the response to the
 * constructor.
 */
using System;
using WeChat.Core.Resp;

namespace WeChat.Core
{
    public class AuthorizationResponsedEventArgs : EventArgs
    {
        public AuthorizationResp Resp { get; set; }

        public AuthorizationResponsedEventArgs(AuthorizationResp resp)
        {
            Resp=resp;
        }
    }
}
