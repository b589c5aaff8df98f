/*
 * Builds the browsing tree for one chat-app account. The constructor stores the account, an id
 * derived from it, and the node store, then wraps the account's root tree node. It attaches one
 * child per category: login devices, payment data, contacts, groups, tags, chats, red envelopes,
 * transfers, posts, favorites, search records, media and channel posts. Each child gets a
 * DataProcAction built from the package and a predicate that keeps only records whose
 * AppUserAccount equals this account, plus category filters. The fields are set before any child
 * is built, and Init runs last to produce the stored root.
 */
using System;
using System.Linq;
using PA.InfraLib.ModelsV2.IM;
using PA.InfraLib.Data;
using PA.InfraLib.ModelsV2.Base;
using VALVAVEX.ModuleCommon.Models.ResouceDescs;
using VALVAVEX.ModuleCommon.ViewServices;
using PA.InfraLib.ModelsV2.Base.Content;
using PA.InfraLib.ModelsV2.IM.WeChat;
using VALVAVEX.Resources;
using VALVAVEX.ModuleCommon.Models;
using VALVAVEX.Modules.Common;
using VALVAVEX.ModuleCommon.ReconstructionRules;
using VALVAVEX.ModuleCommon.MetaData;
using Friend = PA.InfraLib.ModelsV2.IM.WeChat.Friend;
using FriendMessage = PA.InfraLib.ModelsV2.IM.WeChat.FriendMessage;
using GroupMessage = PA.InfraLib.ModelsV2.IM.WeChat.GroupMessage;
using Dynamic = PA.InfraLib.ModelsV2.IM.WeChat.Dynamic;
using FriendGroup = PA.InfraLib.ModelsV2.IM.FriendGroup;

namespace VALVAVEX.Modules.WeChatComponent
{
    /// <summary> 通信账户实例 </summary>
    public sealed class WeChatUserAccountInstance : BaseInstance
    {
        /// <summary> 构造函数 </summary>
        /// <param name="package">数据包</param>
        /// <param name="userAccount">引用的实体</param>
        /// <param name="userAccountRoot">用户账户跟节点</param>
        /// <param name="store">本地存储</param>
        public WeChatUserAccountInstance(CasePackage package, UserAccount userAccount, TreeNode userAccountRoot, TreeNodeStore store)
        {
            // Assigned first because every predicate below compares AppUserAccount with
            // this.UserAccount; the lambdas capture this and read the property each time they run.
            this.UserAccount = userAccount;
            // The existing tree node that the whole instance tree hangs from; it is wrapped, not
            // copied, into the root instance.
            this.UserAccountRoot = userAccountRoot;
            // The id joins Account, SourceApp and ModelID with no separator; for example Account
            // "acc1", SourceApp "W" and ModelID "3" give "acc1W3". The id is passed to every proc
            // helper, and the factory nodes append a category label to it, such as "acc1W3小程序", so
            // each node gets its own key.
            this.id = userAccount.Account + userAccount.SourceApp + userAccount.ModelID;
            // Store is kept for later use; the nodes below index the constructor's store parameter
            // directly, for example store["Account"]["Chat"] for unknown messages.
            this.Store = store;
            // Children are attached to this wrapper in the order of the Add calls below.
            TreeNodeInstance root = new TreeNodeInstance(this.UserAccountRoot);
            //登录设备
            root.Add(new TreeNodeInstance("登录设备", ResType.Weixin登录设备, WeChatViewConfig.LoginDeviceViewConfig) { DataProcAction = LoginDeviceProc(package, c => c.AppUserAccount == this.UserAccount) });
            //银行卡
            root.Add(new TreeNodeInstance("银行卡", ResType.Weixin银行卡, WeChatViewConfig.BankCardViewConfig) { DataProcAction = this.BankCardProc(package, r => r.AppUserAccount == this.UserAccount, this.id, "银行卡") });
            //零钱
            root.Add(new TreeNodeInstance("零钱", ResType.Weixin零钱, WeChatViewConfig.ChangeViewConfig) { DataProcAction = this.ChangeProc(package, r => r.AppUserAccount == this.UserAccount, this.id, "零钱") });
            //好友
            root.Add(new TreeNodeInstance("好友", ResType.Weixin联系人, WeChatViewConfig.FriendViewConfig) { DataProcAction = this.FriendProc(package, r => r.AppUserAccount == this.UserAccount && r.Type == FriendType.Friend, this.id, FriendType.Friend) });
            //小程序
            root.Add(new TreeNodeInstance("小程序", ResType.Weixin联系人, WeChatViewConfig.FriendViewConfig) { DataProcAction = this.FriendProc(package, r => r.AppUserAccount == this.UserAccount && r.Type == FriendType.MiniProgram, this.id, FriendType.MiniProgram) });
            //公众号
            root.Add(new TreeNodeInstance("公众号", ResType.Weixin联系人, WeChatViewConfig.FriendViewConfig) { DataProcAction = this.FriendProc(package, r => r.AppUserAccount == this.UserAccount && r.Type == FriendType.OfficialAccount, this.id, FriendType.OfficialAccount) });
            // The contact nodes share one view config and differ only in FriendType, which appears
            // in both the predicate and the final argument; the two must agree, or the helper gets
            // records of one type while being told another.
            root.Add(new TreeNodeInstance("陌生人", ResType.Weixin联系人, WeChatViewConfig.FriendViewConfig) { DataProcAction = this.FriendProc(package, r => r.AppUserAccount == this.UserAccount && r.Type == FriendType.Stranger, this.id, FriendType.Stranger) });
            // This node filters on FriendType.SearchHistory; the "未分组" chat node further down uses
            // the same type, so these contacts and those chats line up.
            root.Add(new TreeNodeInstance("同群非好友", ResType.Weixin联系人, WeChatViewConfig.FriendViewConfig) { DataProcAction = this.FriendProc(package, r => r.AppUserAccount == this.UserAccount && r.Type == FriendType.SearchHistory, this.id, FriendType.SearchHistory) });
            // System-function contacts match the "系统功能会话" chat node, which filters messages by the
            // same FriendType.SystemFunction.
            root.Add(new TreeNodeInstance("系统功能", ResType.Weixin联系人, WeChatViewConfig.FriendViewConfig) { DataProcAction = this.FriendProc(package, r => r.AppUserAccount == this.UserAccount && r.Type == FriendType.SystemFunction, this.id, FriendType.SystemFunction) });
            // Blacklisted contacts get their own node here, but their messages have no separate
            // chat node; the "好友聊天" predicate accepts both Friend and Blacklist types.
            root.Add(new TreeNodeInstance("黑名单", ResType.Weixin联系人, WeChatViewConfig.FriendViewConfig) { DataProcAction = this.FriendProc(package, r => r.AppUserAccount == this.UserAccount && r.Type == FriendType.Blacklist, this.id, FriendType.Blacklist) });
            //紧急联系人
            root.Add(new TreeNodeInstance("紧急联系人", ResType.Weixin联系人, WeChatViewConfig.WeFriendGroupViewConfig) { DataProcAction = this.FriendGroupProc<EmergencyContacts>(package, r => r.AppUserAccount == this.UserAccount && r.GetType()== typeof(EmergencyContacts), this.id, "紧急联系人") });
            //新朋友
            root.Add(new TreeNodeInstance("新的朋友", ResType.Weixin联系人, WeChatViewConfig.FriendQuestViewConfig) { DataProcAction = this.FriendQuestProc(package, r => r.AppUserAccount == this.UserAccount, this.id) });
            //群组
            root.Add(new TreeNodeInstance("群组", ResType.Weixin联系人, WeChatViewConfig.WeGroupViewConfig) { DataProcAction = this.GroupProc(package, r => r.AppUserAccount == this.UserAccount && r.IsSave == true, this.id, true) });
            // Groups are split on IsSave across this node and the one above. The boolean passed to
            // GroupProc matches the predicate: true for saved groups, false for unsaved ones.
            root.Add(new TreeNodeInstance("未保存群组", ResType.Weixin联系人, WeChatViewConfig.WeGroupViewConfig) { DataProcAction = this.GroupProc(package, r => r.AppUserAccount == this.UserAccount && r.IsSave == false, this.id, false) });
            //标签
            root.Add(new TreeNodeInstance("标签", ResType.OA归档目录, WeChatViewConfig.WeFriendGroupViewConfig) { DataProcAction = this.FriendGroupProc<FriendGroup>(package, r => r.AppUserAccount == this.UserAccount, this.id, "标签") });
            //小程序
            root.Add(new TreeNodeInstance("小程序", ResType.Weixin联系人, WeChatViewConfig.MiniProgramViewConfig) { DataProcAction = DataProcFactory.Default<MiniProgram>(package, r => r.AppUserAccount == this.UserAccount, store["Account"]["MiniProgram"], id+"小程序") });
            //好友聊天
            root.Add(new TreeNodeInstance("好友聊天", ResType.提取数据, WeChatViewConfig.ChatViewConfig) { DataProcAction = this.FriendMessageProc(package, r => r.AppUserAccount == this.UserAccount && r.Friend is Friend friend && (friend.Type==FriendType.Friend|| friend.Type == FriendType.Blacklist), this.id, "好友聊天") });
            //群组聊天
            root.Add(new TreeNodeInstance("群组聊天", ResType.提取数据, WeChatViewConfig.ChatViewConfig) { DataProcAction = this.GroupMessageProc(package, s => s.AppUserAccount == this.UserAccount && ((GroupMessage)s).Group != null, this.id, "群组聊天") });
            //公众号聊天
            root.Add(new TreeNodeInstance("公众号聊天", ResType.提取数据, WeChatViewConfig.ChatViewConfig) { DataProcAction = this.FriendMessageProc(package, r => r.AppUserAccount == this.UserAccount && r.Friend is Friend friend && friend.Type == FriendType.OfficialAccount, this.id, "公众号聊天") });
            //陌生人聊天
            root.Add(new TreeNodeInstance("陌生人聊天", ResType.提取数据, WeChatViewConfig.ChatViewConfig) { DataProcAction = this.FriendMessageProc(package, r => r.AppUserAccount == this.UserAccount && r.Friend is Friend friend && friend.Type == FriendType.Stranger, this.id, "陌生人聊天") });
            //未分组
            root.Add(new TreeNodeInstance("未分组", ResType.提取数据, WeChatViewConfig.ChatViewConfig) { DataProcAction = this.FriendMessageProc(package, r => r.AppUserAccount == this.UserAccount && r.Friend is Friend friend && friend.Type == FriendType.SearchHistory, this.id, "未分组") });
            //系统功能会话
            root.Add(new TreeNodeInstance("系统功能会话", ResType.提取数据, WeChatViewConfig.ChatViewConfig) { DataProcAction = this.FriendMessageProc(package, r => r.AppUserAccount == this.UserAccount && r.Friend is Friend friend && friend.Type == FriendType.SystemFunction, this.id, "系统功能会话") });
            //未知消息会话
            root.Add(new TreeNodeInstance("未知消息", ResType.Apple笔记, WeChatViewConfig.WeMessageViewConfig) { DataProcAction = this.MessageProc<Message>(package, s => s.AppUserAccount == this.UserAccount && (s is FriendMessage ? (s as FriendMessage).Friend == null : s is GroupMessage && (s as GroupMessage).Group == null), store["Account"]["Chat"], this.id, "未知消息") });
            //好友红包
            root.Add(new TreeNodeInstance("好友红包", ResType.微信红包, WeChatViewConfig.WeRedEnvelopeViewConfig) { DataProcAction = this.RedEnvelopeProc<FriendMessage>(package, r => r.AppUserAccount == this.UserAccount && r.Content is RedEnvelopeContent, this.id, "好友红包") });
            //群组红包
            root.Add(new TreeNodeInstance("群红包", ResType.微信红包, WeChatViewConfig.WeRedEnvelopeViewConfig) { DataProcAction = this.RedEnvelopeProc<GroupMessage>(package, r => r.AppUserAccount == this.UserAccount && r.Content is RedEnvelopeContent, this.id, "群组红包") });
            //转账
            root.Add(new TreeNodeInstance("转账", ResType.Weixin转账, WeChatViewConfig.WeTransferViewConfig) { DataProcAction = this.TransferProc<Message>(package, r => r.AppUserAccount == this.UserAccount && r.Content is TransferContent, this.id, "转账") });
            //群收款
            root.Add(new TreeNodeInstance("群收款", ResType.Weixin群收款, WeChatViewConfig.WeTransferViewConfig) { DataProcAction = this.TransferProc<Message>(package, r => r.AppUserAccount == this.UserAccount && r.Content is SplitBillContent, this.id, "群收款") });
            //朋友圈
            root.Add(new TreeNodeInstance("我的朋友圈", ResType.Weixin朋友圈, WeChatViewConfig.WeDynamicViewConfig) { DataProcAction = this.DynamicProc<Dynamic>(package, c => c.AppUserAccount == this.UserAccount && c.Sender?.Account == this.UserAccount.Account && c.GetType()!=typeof(Finder) , this.id,"我的朋友圈") });
            // Sender?.Account yields null when Sender is null, and null differs from a non-null
            // own account. A post with no sender therefore lands here and not under "我的朋友圈".
            // GetType() excludes only the exact Finder type, not types derived from it.
            root.Add(new TreeNodeInstance("好友朋友圈", ResType.Weixin朋友圈, WeChatViewConfig.WeDynamicViewConfig) { DataProcAction = this.DynamicProc<Dynamic>(package, c => c.AppUserAccount == this.UserAccount && c.Sender?.Account != this.UserAccount.Account && c.GetType() != typeof(Finder), this.id, "好友朋友圈")});
            // The AppUserAccount test applies to every branch: a post matches through this
            // account's own post, like or comment only among this account's records. The final
            // Finder exclusion applies to the whole expression. Likers and Comments are
            // enumerated directly, with no null check.
            root.Add(new TreeNodeInstance("与我相关", ResType.Weixin朋友圈, WeChatViewConfig.WeDynamicViewConfig) { DataProcAction = this.DynamicProc<Dynamic>(package, c => c.AppUserAccount == this.UserAccount && (c.Sender?.Account == this.UserAccount.Account || c.Likers.Any(l=>l.Sender?.Account == this.UserAccount.Account) || c.Comments.Any(comment=> comment.From?.Account == this.UserAccount.Account || comment.To?.Account == this.UserAccount.Account)) && c.GetType() != typeof(Finder), this.id, "与我相关")});
            //收藏记录
            root.Add(new TreeNodeInstance("收藏记录", ResType.文件, WeChatViewConfig.WeFavoritesViewConfig) { DataProcAction = DataProcFactory.Default<Favorites>(package, r => r.AppUserAccount == this.UserAccount, store["Account"]["Favorites"], id+"收藏记录") });
            //搜索记录
            root.Add(new TreeNodeInstance("搜索记录", ResType.Weixin本地搜索, WeChatViewConfig.SearchViewConfig) { DataProcAction = DataProcFactory.Default<SearchRecord>(package, r => r.AppUserAccount == this.UserAccount, store["Account"]["SearchRecord"], id + "搜索记录") });
            //时刻
            root.Add(new TreeNodeInstance("时刻", ResType.Weixin朋友圈, WeChatViewConfig.WeDynamicViewConfig) { DataProcAction = DataProcFactory.Default<Story>(package, r => r.AppUserAccount == this.UserAccount, store["Account"]["Story"], id+"时刻") });

            // Resource nodes take the Message base type, so friend and group messages both
            // qualify, unlike the chat nodes. The lowercase key passed last ("image" here) differs
            // per media node. A message counts when its Content is ImageContent and it belongs to
            // this account.
            root.Add(new TreeNodeInstance("图片", ResType.Weixin媒体, WeChatViewConfig.ImageResouceViewConfig) { DataProcAction = this.ResourcesProc<Message>(package, c =>c.Content is ImageContent neirong && c.AppUserAccount == this.UserAccount, id, "image") });
            // Matches messages whose Content is VideoContent, under the "video" key.
            root.Add(new TreeNodeInstance("视频", ResType.Weixin媒体, WeChatViewConfig.VideoResouceViewConfig) { DataProcAction = this.ResourcesProc<Message>(package, c => c.AppUserAccount == this.UserAccount && c.Content is VideoContent, id, "video") });
            // Voice messages match VoiceContent but are handed to the helper under the "audio"
            // key.
            root.Add(new TreeNodeInstance("语音", ResType.Weixin媒体, WeChatViewConfig.AudioViewConfig) { DataProcAction = this.ResourcesProc<Message>(package, c => c.AppUserAccount == this.UserAccount && c.Content is VoiceContent, id, "audio") });
            // Matches any message with AttachmentContent from this account, friend or group.
            root.Add(new TreeNodeInstance("附件", ResType.Weixin媒体, WeChatViewConfig.AttachmentViewConfig) { DataProcAction = this.ResourcesProc<Message>(package, c => c.AppUserAccount == this.UserAccount && c.Content is AttachmentContent, id, "attachment") });

            // Business-card messages go through the same resource helper, under the "businesscard"
            // key, with their own view config.
            root.Add(new TreeNodeInstance("名片", ResType.Weixin名片, WeChatViewConfig.BusinessCardViewConfig) { DataProcAction = this.ResourcesProc<Message>(package, c => c.AppUserAccount == this.UserAccount && c.Content is BusinessCardContent, id, "businesscard") });
            // Link messages use the "link" key; the node is labeled "链接" and uses the Weixin共享
            // resource type.
            root.Add(new TreeNodeInstance("链接", ResType.Weixin共享, WeChatViewConfig.LinkViewConfig) { DataProcAction = this.ResourcesProc<Message>(package, c => c.AppUserAccount == this.UserAccount && c.Content is LinkContent, id, "link") });

            // Channel posts are filtered by flag bits: (Type & Oneself) == Oneself holds whenever
            // that bit is set, whatever other bits are set. A post with Type = Oneself | Hot
            // therefore appears both here and under "热门". The label passed ("我的视频号动态") differs
            // from the node text.
            root.Add(new TreeNodeInstance("我的视频号", ResType.Weixin朋友圈, WeChatViewConfig.WeFinderViewConfig) { DataProcAction = this.ChannelsProc<Finder>(package, c => c.AppUserAccount == this.UserAccount && (c.Type & FinderType.Oneself) == FinderType.Oneself, id, "我的视频号动态") });
            // Tests only the Friend bit of Type, so a post can also match the other Type-based
            // nodes.
            root.Add(new TreeNodeInstance("朋友喜欢", ResType.Weixin朋友圈, WeChatViewConfig.WeFinderViewConfig) { DataProcAction = this.ChannelsProc<Finder>(package, c => c.AppUserAccount == this.UserAccount && (c.Type & FinderType.Friend)==FinderType.Friend, id, "朋友喜欢") });
            // Tests the Hot bit of Type.
            root.Add(new TreeNodeInstance("热门", ResType.Weixin朋友圈, WeChatViewConfig.WeFinderViewConfig) { DataProcAction = this.ChannelsProc<Finder>(package, c => c.AppUserAccount == this.UserAccount && (c.Type & FinderType.Hot) == FinderType.Hot, id, "热门") });
            // Tests the Attention bit of Type.
            root.Add(new TreeNodeInstance("关注动态", ResType.Weixin朋友圈, WeChatViewConfig.WeFinderViewConfig) { DataProcAction = this.ChannelsProc<Finder>(package, c => c.AppUserAccount == this.UserAccount && (c.Type & FinderType.Attention) == FinderType.Attention, id, "关注动态") });
            // This and the next node test Setting rather than Type. A collected post can therefore
            // also appear under any Type-based node whose bit is set.
            root.Add(new TreeNodeInstance("收藏的动态", ResType.Weixin朋友圈, WeChatViewConfig.WeFinderViewConfig) { DataProcAction = this.ChannelsProc<Finder>(package, c => c.AppUserAccount == this.UserAccount && (c.Setting & FinderSetting.Collect) == FinderSetting.Collect, id, "收藏的动态") });
            // Tests the Like bit of Setting; a post both liked and collected shows in both nodes.
            root.Add(new TreeNodeInstance("赞过的动态", ResType.Weixin朋友圈, WeChatViewConfig.WeFinderViewConfig) { DataProcAction = this.ChannelsProc<Finder>(package, c => c.AppUserAccount == this.UserAccount && (c.Setting & FinderSetting.Like) == FinderSetting.Like, id, "赞过的动态") });
            // Init runs only after every child has been added. Its return value, not root itself,
            // becomes RootNodeInstance.
            this.RootNodeInstance = root.Init(null);
        }
    }
}
