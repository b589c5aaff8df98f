/*
 * Mini program build kinds, with default values Release 0, Test 1 and Preview 2.
 */
namespace WeChat.Core.Enums
{
    public enum MiniprogramType
    {
        Release,Test,Preview
    }
}
