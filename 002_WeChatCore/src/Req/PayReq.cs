namespace WeChat.Core.Req
{
    /// <summary>
    /// Fields come from the server's prepay order; Sign covers the others, so none may change after
    /// signing. PackageValue is "Sign=WXPay" for app payments.
    /// </summary>
    public class PayReq
    {
        public string AppId { get; set; }
        public string PartnerId { get; set; }
        public string PrepayId { get; set; }
        public string NonceStr { get; set; }
        public string TimeStamp { get; set; }
        public string PackageValue { get; set; }
        public string Sign { get; set; }
    }
}
