/*
 * Scene values for subscribe messages; Help is set to 1 rather than zero.
 */
namespace WeChat.Core.Enums
{
    public enum SubscribeMessageScene
    {
        Help=1
    }
}
