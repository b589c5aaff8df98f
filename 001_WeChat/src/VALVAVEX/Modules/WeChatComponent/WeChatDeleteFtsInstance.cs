/*
 * Builds the tree of restored records for one user account. Each node pairs a label, icon and view
 * config with a DataProcAction that pulls matching records out of the case package. Every node's
 * filter keeps only records whose AppUserAccount is this account and which either have IsFromFTS
 * set or a Deleted state of Restore. Each filter then narrows further by record type, contact
 * type, group save flag, sender or message content. The constructor builds all nodes in one
 * collection initializer and stores the result of Init in RootNodeInstance. The shared id is
 * passed to every proc except the login-device one, either with a label or joined with a suffix.
 */
namespace VALVAVEX.Modules.WeChatComponent
{
    using VALVAVEX.ModuleCommon.Models;
    using System;
    using System.Linq;
    using PA.InfraLib.ModelsV2.IM;
    using VALVAVEX.Resources;
    using VALVAVEX.ModuleCommon.ViewModels;
    using PA.InfraLib.Interfaces;
    using PA.InfraLib.ModelsV2.IM.WeChat;
    using PA.InfraLib.ModelsV2;
    using VALVAVEX.Helper;
    using VALVAVEX.Proto;
    using VALVAVEX.Modules.Actions;
    using VALVAVEX.ModuleCommon.Components.ChatTemplates;

    /// <summary>
    /// UserAccount, UserAccountRoot, Store, id and RootNodeInstance are not declared in this class,
    /// so they come from BaseInstance; this constructor is what fills them in.
    /// </summary>
    public class WeChatDeleteFtsInstance : BaseInstance
    {
        /// <summary>
        /// package is the only data source the filters read from; store supplies the target nodes
        /// handed to the chat, favorites, search-record and story procs; userAccountRoot is the
        /// parent under which every restored category appears.
        /// </summary>
        public WeChatDeleteFtsInstance(PA.InfraLib.Data.CasePackage package, UserAccount userAccount, TreeNode userAccountRoot, TreeNodeStore store)
        {
            // Assigned first because the id below dereferences UserAccount right away, so a null
            // userAccount throws a NullReferenceException before any node is built.
            UserAccount = userAccount;
            // Must be set before RestoreRoot is created, since the new root node is constructed
            // from UserAccountRoot.
            UserAccountRoot = userAccountRoot;
            // String concatenation turns each part into text and treats a null part as empty. For
            // example, an Account "u1", SourceApp shown as "A" and ModelID shown as "5" give
            // "u1A5恢复数据". Procs that take a suffix append it to this, as in id + "收藏记录".
            id = UserAccount.Account + UserAccount.SourceApp + UserAccount.ModelID + @"恢复数据";
            // The node builders below index the store parameter directly, as in
            // store["Account"]["Favorites"], rather than reading this property.
            Store = store;
            // The collection initializer adds children to the new root in listed order: devices,
            // cards, change, contacts, chats, payments, moments, favorites, searches and stories.
            // Friend chats accept Friend and BlackList contacts. Unknown messages are
            // FriendMessages with a null Friend or GroupMessages with a null Group. A Dynamic with
            // a null Sender falls under 好友朋友圈, because null != UserAccount.Account is true. In
            // 与我相关, && binds before ||, so the inner restore check guards only the comment From
            // test; the outer check still applies to the whole Dynamic.
            TreeNodeInstance RestoreRoot = new TreeNodeInstance(UserAccountRoot)
            {
                //登录设备
                new TreeNodeInstance(@"登录设备", ResType.UI_ICO_SETTINGS_Device, WeChatViewConfig.LoginDeviceViewConfig)
                {
                    // This pattern is repeated in every child: a record passes only if its
                    // AppUserAccount equals this account and it either came from FTS or its
                    // Deleted state is Restore. A record with IsFromFTS false and any other
                    // Deleted state is dropped. The lambda captures this, so UserAccount is read
                    // each time the filter runs, not once here. Unlike the other procs,
                    // LoginDeviceProc receives no id or label.
                    DataProcAction = LoginDeviceProc(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore))
                },
                //银行卡
                new TreeNodeInstance(@"银行卡", ResType.UI_ICO_ATTACHMENT_BANK, WeChatViewConfig.BankCardViewConfig)
                {
                    DataProcAction = BankCardProc(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore),
                    id,@"银行卡")
                },
                //零钱
                new TreeNodeInstance(@"零钱", ResType.UI_ICO_CHANGE, WeChatViewConfig.ChangeViewConfig)
                {
                    DataProcAction = ChangeProc(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted == PA.InfraLib.Files.DeletedState.Restore),
                    id,@"零钱")
                },
                //联系人-Start
                //好友
                new TreeNodeInstance(@"好友", ResType.UI_ICO_CONTACT, WeChatViewConfig.FriendViewConfig)
                {
                    DataProcAction = FriendProc(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted == PA.InfraLib.Files.DeletedState.Restore) && o.Type==FriendType.Friend,
                    id, FriendType.Friend)
                },
                //小程序
                new TreeNodeInstance(@"小程序", ResType.UI_ICO_CONTACT, WeChatViewConfig.FriendViewConfig)
                {
                    DataProcAction = FriendProc(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted == PA.InfraLib.Files.DeletedState.Restore) && o.Type==FriendType.MiniProgram,
                    id,FriendType.MiniProgram)
                },
                //公众号
                new TreeNodeInstance(@"公众号", ResType.UI_ICO_CONTACT, WeChatViewConfig.FriendViewConfig)
                {
                    DataProcAction = FriendProc(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted == PA.InfraLib.Files.DeletedState.Restore) && o.Type==FriendType.PublicNumber,
                    id,FriendType.PublicNumber)
                },
                //陌生人
                new TreeNodeInstance(@"陌生人", ResType.UI_ICO_CONTACT, WeChatViewConfig.FriendViewConfig)
                {
                    DataProcAction = FriendProc(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted == PA.InfraLib.Files.DeletedState.Restore) && o.Type==FriendType.Other,
                    id,FriendType.Other)
                },
                //黑名单
                new TreeNodeInstance(@"黑名单", ResType.UI_ICO_CONTACT, WeChatViewConfig.FriendViewConfig)
                {
                    DataProcAction = FriendProc(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted == PA.InfraLib.Files.DeletedState.Restore) && o.Type==FriendType.BlackList,
                    id,FriendType.BlackList)
                },
                //紧急联系人
                new TreeNodeInstance(@"紧急联系人", ResType.UI_ICO_CONTACT, WeChatViewConfig.FriendViewConfig)
                {
                    DataProcAction = this.FriendGroupProc<EmergencyContacts>(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted == PA.InfraLib.Files.DeletedState.Restore) && o.GetType() == typeof(EmergencyContacts),
                    id, @"紧急联系人")
                },
                //群组
                new TreeNodeInstance(@"群组", ResType.UI_ICO_CONTACT, WeChatViewConfig.WeGroupViewConfig)
                {
                    DataProcAction = GroupProc(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted == PA.InfraLib.Files.DeletedState.Restore) && o.IsSave ,
                    id, true)
                },
                //未保存群组
                new TreeNodeInstance(@"未保存群组", ResType.UI_ICO_CONTACT, WeChatViewConfig.WeGroupViewConfig)
                {
                    DataProcAction = GroupProc(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted == PA.InfraLib.Files.DeletedState.Restore) && !o.IsSave,
                    id,false)
                },
                //标签
                new TreeNodeInstance(@"标签", ResType.UI_ICO_TAG, WeChatViewConfig.WeFriendGroupViewConfig)
                {
                    DataProcAction = this.FriendGroupProc<FriendGroup>(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted == PA.InfraLib.Files.DeletedState.Restore),
                    id, @"标签"),
                },
                //联系人-End
                //对话模块-Start
                //好友聊天
                new TreeNodeInstance(@"好友聊天", ResType.UI_ICO_CHAT, WeChatViewConfig.ChatViewConfig)
                {
                    DataProcAction = FriendMessageProc(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore) && o.Friend is PA.InfraLib.ModelsV2.IM.WeChat.Friend x && (x.Type == FriendType.Friend|| x.Type == FriendType.BlackList),
                    id,@"好友聊天")
                },
                //群组聊天
                new TreeNodeInstance(@"群组聊天", ResType.UI_ICO_CHAT, WeChatViewConfig.ChatViewConfig)
                {
                    DataProcAction = GroupMessageProc(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore) && o.Group!=null,
                    id,@"群组聊天")
                },
                //公众号聊天
                new TreeNodeInstance(@"公众号聊天", ResType.UI_ICO_CHAT, WeChatViewConfig.ChatViewConfig)
                {
                    DataProcAction = FriendMessageProc(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore) && o.Friend is PA.InfraLib.ModelsV2.IM.WeChat.Friend x && x.Type == FriendType.PublicNumber,
                    id,@"公众号聊天")
                },
                //陌生人聊天
                new TreeNodeInstance(@"陌生人聊天", ResType.UI_ICO_CHAT, WeChatViewConfig.ChatViewConfig)
                {
                    DataProcAction = FriendMessageProc(package, (o) => o.AppUserAccount == UserAccount &&(o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore) && o.Friend is PA.InfraLib.ModelsV2.IM.WeChat.Friend x && x.Type == FriendType.Other,
                    id,@"陌生人聊天")
                },
                //未知消息
                new TreeNodeInstance(@"未知消息", ResType.UI_ICO_UNKNOWN, WeChatViewConfig.WeMessageViewConfig)
                {
                    DataProcAction = this.MessageProc<PA.InfraLib.ModelsV2.Base.Message>(package, (o) => o.AppUserAccount == UserAccount &&(o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore) &&
                    ((o is PA.InfraLib.ModelsV2.IM.WeChat.FriendMessage x && x.Friend == null)|| (o is PA.InfraLib.ModelsV2.IM.WeChat.GroupMessage y && y.Group == null)),
                    store["Account"]["Chat"],id,@"未知消息")
                },
                //好友红包
                new TreeNodeInstance(@"好友红包", ResType.UI_ICO_RED, WeChatViewConfig.WeRedEnvelopeViewConfig)
                {
                    DataProcAction = this.RedEnvelopeProc<PA.InfraLib.ModelsV2.IM.WeChat.FriendMessage>(package, (o) => o.AppUserAccount == UserAccount &&(o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore) && o.Content is PA.InfraLib.ModelsV2.Base.Content.RedEnvelopeContent,
                    id,@"好友红包")
                },
                //群红包
                new TreeNodeInstance(@"群红包", ResType.UI_ICO_RED, WeChatViewConfig.WeRedEnvelopeViewConfig)
                {
                    DataProcAction = this.RedEnvelopeProc<PA.InfraLib.ModelsV2.IM.WeChat.GroupMessage>(package, (o) => o.AppUserAccount == UserAccount &&(o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore) && o.Content is PA.InfraLib.ModelsV2.Base.Content.RedEnvelopeContent,
                    id,@"群组红包")
                },
                //转账
                new TreeNodeInstance(@"转账", ResType.UI_ICO_TRANSFER, WeChatViewConfig.WeTransferViewConfig)
                {
                    DataProcAction = this.TransferProc<PA.InfraLib.ModelsV2.Base.Message>(package, (o) =>o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore) && o.Content is PA.InfraLib.ModelsV2.Base.Content.TransferContent,
                    id,@"转账")
                },
                //群收款
                new TreeNodeInstance(@"群收款", ResType.UI_ICO_SPLIT_BILL, WeChatViewConfig.WeTransferViewConfig)
                {
                    DataProcAction = this.TransferProc<PA.InfraLib.ModelsV2.Base.Message>(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore) && o.Content is PA.InfraLib.ModelsV2.Base.Content.SplitBillContent,
                    id,@"群收款")
                },
                //朋友圈-Start
                //我的朋友圈
                new TreeNodeInstance(@"我的朋友圈", ResType.UI_ICO_FACE_BOOK, WeChatViewConfig.WeDynamicViewConfig)
                {
                    DataProcAction = this.DynamicProc<PA.InfraLib.ModelsV2.IM.WeChat.Dynamic>(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore) && o.Sender?.Account == UserAccount.Account,
                    id, @"我的朋友圈")
                },
                //好友朋友圈
                new TreeNodeInstance(@"好友朋友圈", ResType.UI_ICO_FACE_BOOK, WeChatViewConfig.WeDynamicViewConfig)
                {
                    DataProcAction = this.DynamicProc<PA.InfraLib.ModelsV2.IM.WeChat.Dynamic>(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore) && o.Sender?.Account != UserAccount.Account,
                    id,@"好友朋友圈")
                },
                //与我相关
                new TreeNodeInstance(@"与我相关",ResType.UI_ICO_FACE_BOOK,WeChatViewConfig.WeDynamicViewConfig)
                {
                    DataProcAction = this.DynamicProc<PA.InfraLib.ModelsV2.IM.WeChat.Dynamic>(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore) && (o.Sender?.Account == UserAccount.Account ||
                    o.Likers.Any(l=>l.Sender?.Account==UserAccount.Account && (o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore)) ||
                    o.Comments.Any(c=> c.From?.Account==UserAccount.Account && (o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore) || c.To?.Account == UserAccount.Account)) && (o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore),
                    id,@"与我相关")
                },
                //收藏记录
                new TreeNodeInstance(@"收藏记录", ResType.UI_ICO_COLLECT, WeChatViewConfig.WeFavoritesViewConfig)
                {
                    DataProcAction = DataProcFactory.Default<PA.InfraLib.ModelsV2.Base.Favorites>(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore), store["Account"]["Favorites"], id + @"收藏记录")
                },
                //搜索记录
                new TreeNodeInstance(@"搜索记录", ResType.UI_ICO_SEARCH, WeChatViewConfig.SearchViewConfig)
                {
                    DataProcAction = DataProcFactory.Default<SearchRecord>(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore), store["Account"]["SearchRecord"], id + @"搜索记录")
                },
                //时刻
                new TreeNodeInstance(@"时刻",ResType.UI_ICO_FACE_BOOK,WeChatViewConfig.WeDynamicViewConfig)
                {
                    DataProcAction = VALVAVEX.ModuleCommon.Models.DataProcFactory.Default<PA.InfraLib.ModelsV2.IM.WeChat.Story>(package, (o) => o.AppUserAccount == UserAccount && (o.IsFromFTS|| o.Deleted== PA.InfraLib.Files.DeletedState.Restore), store["Account"]["Story"], id + @"时刻")
                }
                //朋友圈-End
            };

            // Init runs only after the initializer has added every child, so it sees the complete
            // tree; the value it returns, not RestoreRoot itself, is what RootNodeInstance holds.
            this.RootNodeInstance = RestoreRoot.Init();
        }
    }
}
