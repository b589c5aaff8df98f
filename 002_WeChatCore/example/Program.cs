/*
 * Wires a console IWeChatHelper the way a caller would and sends one pay request through it. The
 * helper answers synchronously: RequestPay builds a PayResp and raises Paid before returning, so
 * the handler must be attached first. Initialize stores the app id that RequestPay later compares
 * with the request's AppId, so it must run before any request.
 */
using System;
using System.Collections.Generic;
using WeChat.Core;
using WeChat.Core.Enums;
using WeChat.Core.Req;
using WeChat.Core.Resp;

// A caller hands the library its platform's IWeChatHelper; here a console one, which has no
// platform client, so a pay request is answered as unsupported (unpaid).
IWeChatHelper helper = new ConsoleWeChatHelper();
// With the request below, the AppId matches and Sign is set, so the helper reports ERR_UNSUPPORT
// and this prints the not-paid line.
helper.Paid += (s, e) => Console.WriteLine(e.Resp.ErrCode == ErrCode.ERR_OK
    ? "paid, transaction " + e.Resp.Transaction
    : $"not paid: {e.Resp.ErrCode} ({e.Resp.ErrStr})");
if (!helper.Initialize("wx0123456789abcdef")) return;
helper.RequestPay(new PayReq
{
    AppId = "wx0123456789abcdef", PartnerId = "1900000109", PrepayId = "wx201410272009395522657a690389285100",
    NonceStr = Guid.NewGuid().ToString("N"), TimeStamp = DateTimeOffset.UtcNow.ToUnixTimeSeconds().ToString(),
    PackageValue = "Sign=WXPay", Sign = "C380BEC2BFD727A4B6845133519F3AD6"
});

class ConsoleWeChatHelper : IWeChatHelper
{
    string appId;
    public bool IsWXAppInstalled => false;
    public bool SupportTimeline => false;
    public bool Initialize(string appId, string para = "") { this.appId = appId; return !string.IsNullOrEmpty(appId); }
    public void RequestPay(PayReq req)
    {
        var resp = new PayResp { Transaction = req.PrepayId };
        // The checks run in this order: a request for another app or without a Sign gets ERR_COMM
        // even if a client were present, and only a matching, signed request reaches the install
        // check.
        if (req.AppId != appId || string.IsNullOrEmpty(req.Sign)) { resp.ErrCode = ErrCode.ERR_COMM; resp.ErrStr = "request not for this app or unsigned"; }
        else if (!IsWXAppInstalled) { resp.ErrCode = ErrCode.ERR_UNSUPPORT; resp.ErrStr = "no platform client on this machine"; }
        Paid?.Invoke(this, new WeChatResponseEventArgs<PayResp>(resp));
    }
    public void RequestUserInfo() => throw new NotSupportedException();
    public void LaunchMiniProgram(string miniProgramId, string path, MiniprogramType miniprogramType) => throw new NotSupportedException();
    public void SubscribeMessage(SubscribeMessageReq req) => throw new NotSupportedException();
    public void ShareMiniProgram(string webpageUrl, MiniprogramType miniprogramType, string userName, string path, string title, string description, IList<byte> thumbData) => throw new NotSupportedException();
#pragma warning disable CS0067
    public event EventHandler<WeChatResponseEventArgs<LaunchMiniProgramResp>> MiniProgramLaunched;
    public event EventHandler<WeChatResponseEventArgs<AuthorizationResp>> AuthorizationResponsed;
    public event EventHandler<GetMessageFromWXEventArgs> GetMessageFromWX;
    public event EventHandler<WeChatResponseEventArgs<SubscribeMessageResp>> MessageSubscribed;
    public event EventHandler<WeChatResponseEventArgs<SendMessageToWXResp>> MessageSentToWX;
#pragma warning restore CS0067
    public event EventHandler<WeChatResponseEventArgs<PayResp>> Paid;
}
