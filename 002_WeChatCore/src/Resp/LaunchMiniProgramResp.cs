/*
 * Mini program launch result adding ExtMsg text and an integer Type.
 */
using System;

namespace WeChat.Core.Resp
{
    public class LaunchMiniProgramResp : BaseResp
    {
        public string ExtMsg { get; set; }
        public int Type { get; set; }
    }
}
