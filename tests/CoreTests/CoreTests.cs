using System;
using System.Collections.Generic;
using WeChat.Core;
using WeChat.Core.Enums;
using WeChat.Core.Req;
using WeChat.Core.Resp;
using Xunit;

public class CoreTests
{
    // A caller's implementation: answers a pay request later through Paid, as the contract says.
    class Helper : IWeChatHelper
    {
        public PayResp Next;
        public bool IsWXAppInstalled => true;
        public bool SupportTimeline => true;
        public bool Initialize(string appId, string para = "") => true;
        public void RequestPay(PayReq req) { Next.Transaction = req.PrepayId; Paid?.Invoke(this, new WeChatResponseEventArgs<PayResp>(Next)); }
        public void RequestUserInfo() { }
        public void LaunchMiniProgram(string id, string path, MiniprogramType type) { }
        public void SubscribeMessage(SubscribeMessageReq req) { }
        public void ShareMiniProgram(string url, MiniprogramType type, string user, string path, string title, string desc, IList<byte> thumb) { }
#pragma warning disable CS0067
        public event EventHandler<WeChatResponseEventArgs<LaunchMiniProgramResp>> MiniProgramLaunched;
        public event EventHandler<WeChatResponseEventArgs<AuthorizationResp>> AuthorizationResponsed;
        public event EventHandler<GetMessageFromWXEventArgs> GetMessageFromWX;
        public event EventHandler<WeChatResponseEventArgs<SubscribeMessageResp>> MessageSubscribed;
        public event EventHandler<WeChatResponseEventArgs<SendMessageToWXResp>> MessageSentToWX;
#pragma warning restore CS0067
        public event EventHandler<WeChatResponseEventArgs<PayResp>> Paid;
    }

    [Fact]
    public void RequestPay_ReportsThePayRespThroughPaid()
    {
        IWeChatHelper helper = new Helper { Next = new PayResp { ErrCode = ErrCode.ERR_USER_CANCEL } };
        BaseResp got = null;
        helper.Paid += (s, e) => got = e.Resp;
        helper.RequestPay(new PayReq { PrepayId = "wx2014", PackageValue = "Sign=WXPay" });
        Assert.Equal(ErrCode.ERR_USER_CANCEL, Assert.IsType<PayResp>(got).ErrCode);
        Assert.Equal("wx2014", got.Transaction);
    }

    [Fact]
    public void ErrCode_MatchesThePlatformsIntegers()
    {
        Assert.Equal(new[] { 0, -1, -2, -3, -4, -5 }, Array.ConvertAll(new[] { ErrCode.ERR_OK, ErrCode.ERR_COMM,
            ErrCode.ERR_USER_CANCEL, ErrCode.ERR_SENT_FAILED, ErrCode.ERR_AUTH_DENIED, ErrCode.ERR_UNSUPPORT }, c => (int)c));
    }

    [Fact]
    public void EnumsPassedAsIntegers_KeepTheirValues()
    {
        Assert.Equal(new[] { 0, 1, 2 }, new[] { (int)MiniprogramType.Release, (int)MiniprogramType.Test, (int)MiniprogramType.Preview });
        Assert.False(Enum.IsDefined(typeof(SubscribeMessageScene), 0));
    }
}
