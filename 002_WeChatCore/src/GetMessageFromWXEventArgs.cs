/*
 * Event payload for GetMessageFromWX that wraps a BaseReqInfo whose only field is OpenId.
 */
using System;

namespace WeChat.Core
{
    public class GetMessageFromWXEventArgs : EventArgs
    {
        public BaseReqInfo Info { get; set; }

        public GetMessageFromWXEventArgs(BaseReqInfo info)
        {
            Info=info;
        }
    }
}
