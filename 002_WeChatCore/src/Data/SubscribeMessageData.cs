/*
 * Shapes with lowercase property names for one subscribe message content entry: a value and a
 * color.
 */
namespace WeChat.Core.Data
{
    public class SubscribeMessageData
    {
        public SubscribeMessageContent content { get; set; }
    }

    public class SubscribeMessageContent{
        public string value { get; set; }
        public string color { get; set; }
    }
}
