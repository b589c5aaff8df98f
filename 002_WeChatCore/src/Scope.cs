/*
 * Holds the scope string used to request user info authorization.
 */
namespace WeChat.Core
{
    public static class Scope
    {
        public const string USER_INFO = "snsapi_userinfo";
    }
}
