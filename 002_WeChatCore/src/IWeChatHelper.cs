/*
 * Defines the surface of a WeChat bridge: two capability flags, an Initialize that takes an app id
 * and returns success as a bool, and void request methods. Outcomes come back through events
 * carrying WeChatResponseEventArgs of a BaseResp subtype. GetMessageFromWX is the exception and
 * carries a BaseReqInfo instead.
 */
using System;
using System.Collections.Generic;
using WeChat.Core.Enums;
using WeChat.Core.Req;
using WeChat.Core.Resp;

namespace WeChat.Core
{
    public interface IWeChatHelper
    {
        bool IsWXAppInstalled { get; }
        bool SupportTimeline { get; }
        /// <summary>
        /// para is optional and defaults to an empty string.
        /// </summary>
        bool Initialize(string appId,string para="");
        void RequestUserInfo();
        void LaunchMiniProgram(string miniProgramId,string path,MiniprogramType miniprogramType);
        void SubscribeMessage(SubscribeMessageReq req);
        void RequestPay(PayReq req);
        void ShareMiniProgram(string webpageUrl, MiniprogramType miniprogramType, string userName, string path, string title, string description, IList<byte> thumbData);
        event EventHandler<WeChatResponseEventArgs<LaunchMiniProgramResp>> MiniProgramLaunched;
        event EventHandler<WeChatResponseEventArgs<AuthorizationResp>> AuthorizationResponsed;
        event EventHandler<GetMessageFromWXEventArgs> GetMessageFromWX;
        event EventHandler<WeChatResponseEventArgs<SubscribeMessageResp>> MessageSubscribed;
        event EventHandler<WeChatResponseEventArgs<PayResp>> Paid;
        event EventHandler<WeChatResponseEventArgs<SendMessageToWXResp>> MessageSentToWX;
    }
}
