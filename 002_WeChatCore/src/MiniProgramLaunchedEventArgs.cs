/*
 * Event payload holding one LaunchMiniProgramResp, the same shape as
 * WeChatResponseEventArgs<LaunchMiniProgramResp>.
 */
using System;
using WeChat.Core.Resp;

namespace WeChat.Core
{
    public class MiniProgramLaunchedEventArgs : EventArgs
    {
        public LaunchMiniProgramResp Resp { get; set; }

        public MiniProgramLaunchedEventArgs(LaunchMiniProgramResp resp)
        {
            Resp=resp;
        }
    }
}
