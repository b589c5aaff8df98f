/*
 * Builds the table and chat view configurations that display WeChat data: accounts, devices,
 * cards, friends, groups, chats, messages, payments, favorites, posts, searches, bills, media and
 * work records. Each static property getter creates a new view service, fills its column
 * collection and, for some views, a Name, a ChatConfig header or a double-click command, then
 * returns it. Nothing is cached, so every read yields an independent object. The group, friend-tag
 * and chat tables send double-clicks to one private handler, which rebuilds a tree node name from
 * the clicked row and opens each matching node through RegionService.
 */
using PA.InfraLib.ModelsV2.Base;
using PA.InfraLib.ModelsV2.Base.Content;
using PA.InfraLib.ModelsV2.IM;
using PA.InfraLib.ModelsV2.IM.WeChat;
using PA.InfraLib.ModelsV2.IM.WeChat.CSharp;
using PA.InfraLib.ModelsV2.IM.WeChat.Cloud;
using PA.InfraLib.Pub.ModelsV2.IM.WeChat.EnterpriseWeChat;
using System;
using VALVAVEX.Helper;
using VALVAVEX.ModuleCommon;
using VALVAVEX.ModuleCommon.CommonComponents.Media.Views.Resources;
using VALVAVEX.ModuleCommon.Components.ChatTemplates;
using VALVAVEX.ModuleCommon.ViewServices;
using VALVAVEX.ModuleCommon.ViewServices.Configs;
using LightKit.Binder;
using VALVAVEX.ModuleCommon.Services;
using VALVAVEX.ModuleCommon.Models;
using Group = PA.InfraLib.ModelsV2.IM.WeChat.Group;
using Dynamic = PA.InfraLib.ModelsV2.IM.WeChat.Dynamic;

namespace VALVAVEX.Modules.WeChatComponent
{
    /// <summary>
    /// 微信数据视图配置
    /// </summary>
    public static class WeChatViewConfig
    {
        /// <summary>
        /// 账户详情视图
        /// </summary>
        public static TableViewService AccountViewConfig
        {
            // Runs on every read and returns a new TableViewService, so a caller that edits the
            // columns it receives changes only its own copy. This view gets no Name, unlike the
            // views that assign one with nameof.
            get
            {
                var view = new TableViewService();
                
                // Ten columns over UserAccount rows, added in the listed order. The header 账号
                // reads CustomAccount while 微信ID reads Account, so the two account properties stay
                // separate. No SetOptions call follows, so this collection keeps whatever options
                // it is created with.
                view.Columns = new TableColumnCollection
                {
                    new TableImageColumn("头像",P.Path<UserAccount>(o=>o.HeadPortraitNode)),
                    new TableColumn("账号",100,P.Path<UserAccount>(o=>o.CustomAccount)),
                    new TableColumn("昵称",150,P.Path<UserAccount>(o=>o.NickName)),
                    new TableColumn("性别",55,P.Path<UserAccount>(o=>o.Gender)),
                    new TableColumn("手机号码",130,P.Path<UserAccount>(o=>o.PhoneNumber)),
                    new TableColumn("邮箱",130,P.Path<UserAccount>(o=>o.Email)),
                    new TableColumn("签名",100,P.Path<UserAccount>(o=>o.Signature)),
                    new TableColumn("地区",100,P.Path<UserAccount>(o=>o.Region)),
                    new TableColumn("微信ID",100,P.Path<UserAccount>(o=>o.Account)),
                    new TableImageColumn("朋友圈封面",P.Path<UserAccount>(o=>o.CoverImage)),
                };

                // The view is handed back without being stored, so the next read of
                // AccountViewConfig builds another one.
                return view;
            }
        }

        /// <summary>
        /// 登录设备
        /// </summary>
        public static TableViewService LoginDeviceViewConfig
        {
            // Builds a four-column table over LoginDevice rows. Like the account and bank card
            // getters, it sets neither a Name nor any collection options.
            get
            {
                var view = new TableViewService();

                // LastLoginTime goes through TableDateTimeColumn, which takes no width argument
                // here, while the other three columns each pass 100.
                view.Columns = new TableColumnCollection
                {
                    new TableColumn("Id",100,P.Path<LoginDevice>(o=>o.Id)),
                    new TableColumn("设备名称",100,P.Path<LoginDevice>(o=>o.Name)),
                    new TableColumn("类型",100,P.Path<LoginDevice>(o=>o.Type)),
                    new TableDateTimeColumn("最后一次登录时间",P.Path<LoginDevice>(o=>o.LastLoginTime))
                };

                return view;
            }
        }

        /// <summary>
        /// 银行卡
        /// </summary>
        public static TableViewService BankCardViewConfig
        {
            // Builds a table over BankCard rows with four plain columns and no SetOptions call.
            get
            {
                var view = new TableViewService();

                // The card number column gets width 300, the widest in this getter, against 70 to
                // 160 for the other columns.
                view.Columns = new TableColumnCollection
                {
                    new TableColumn("银行",90,P.Path<BankCard>(o=>o.BankName)),
                    new TableColumn("类型",70,P.Path<BankCard>(o=>o.CardType)),
                    new TableColumn("卡号",300,P.Path<BankCard>(o=>o.CardNumber)),
                    new TableColumn("预留手机号",160,P.Path<BankCard>(o=>o.PhoneNumber))
                };

                return view;
            }
        }

        /// <summary>
        /// 好友数据视图
        /// </summary>
        public static TableViewService FriendViewConfig
        {
            // Builds the friend list table over Friend rows. It sets no Name and no double-click
            // command, so double-clicking a friend row never reaches ViewConfig_RowDoubleClick.
            get
            {
                var view = new TableViewService();

                // Thirteen columns. SetOptions is chained onto the finished initializer and its
                // result is what Columns receives, so EnabledSourceAppColumn is already false when
                // the view is returned. The last two image columns pass -1 as width while the head
                // portrait column passes none; how -1 is read is up to TableImageColumn.
                view.Columns = new TableColumnCollection
                {
                    new TableImageColumn("头像",P.Path<Friend>(o=>o.HeadPortraitNode)),
                    new TableColumn("昵称",150,P.Path<Friend>(o=>o.NickName)),
                    new TableColumn("账号",100,P.Path<Friend>(o=>o.CustomAccount)),
                    new TableColumn("备注名",70,P.Path<Friend>(o=>o.RemarkName)),
                    new TableColumn("性别",55,P.Path<Friend>(o=>o.Gender)),
                    new TableColumn("签名",100,P.Path<Friend>(o=>o.Signature)),
                    new TableColumn("地区",100,P.Path<Friend>(o=>o.Region)),
                    new TableColumn("微信ID",100,P.Path<Friend>(o=>o.Account)),
                    new TableColumn("手机号",100,P.Path<Friend>(o=>o.PhoneNumber)),
                    new TableColumn("添加方式",100,P.Path<Friend>(o=>o.Source)),
                    new TableColumn("描述",100,P.Path<Friend>(o=>o.Description)),
                    new TableImageColumn("朋友圈封面",-1,P.Path<Friend>(o=>o.CoverImage)),
                    new TableImageColumn("附加图片",-1,P.Path<Friend>(o=>o.AttachedPictureNode)),
                }.SetOptions(o=>o.EnabledSourceAppColumn=false);

                return view;
            }
        }

        /// <summary>
        /// 好友请求记录数据视图
        /// </summary>
        public static TableViewService FriendQuestViewConfig
        {
            // Builds the friend request table. Its first three columns read through o.Friend, so
            // each request row shows the avatar, nickname and account of the friend nested in that
            // request.
            get
            {
                var view = new TableViewService();

                // The head portrait column passes -2 as width, the only column in this getter to
                // do so. The request content column gets 55 and the recommendation flag gets 100.
                view.Columns = new TableColumnCollection
                {
                    new TableImageColumn("头像",-2,P.Path<FriendRequest>(o=>o.Friend.HeadPortraitNode)),
                    new TableColumn("昵称",70,P.Path<FriendRequest>(o=>o.Friend.NickName)),
                    new TableColumn("账号",70,P.Path<FriendRequest>(o=>o.Friend.Account)),
                    new TableColumn("好友请求内容",55,P.Path<FriendRequest>(o=>o.Content)),
                    new TableColumn("是否系统推荐",100,P.Path<FriendRequest>(o=>o.IsSystemRecommend)),
                    new TableDateTimeColumn("最后更新时间",P.Path<FriendRequest>(o=>o.LastUpdateTime))

                }.SetOptions(o => o.EnabledSourceAppColumn = false);

                return view;
            }
        }

        /// <summary>
        /// 小程序数据视图
        /// </summary>
        public static TableViewService MiniProgramViewConfig
        {
            // Builds a table over MiniProgram rows with the same options call as the friend views.
            get
            {
                var view = new TableViewService();

                // Description passes -1 as width while the name and ID columns pass 70. The date
                // column shows LastUseTime.
                view.Columns = new TableColumnCollection
                {
                    new TableImageColumn("头像",-2,P.Path<MiniProgram>(o=>o.HeadPortraitNode)),
                    new TableColumn("小程序名称",70,P.Path<MiniProgram>(o=>o.Name)),
                    new TableColumn("小程序ID",70,P.Path<MiniProgram>(o=>o.ProgramID)),
                    new TableColumn("描述",-1,P.Path<MiniProgram>(o=>o.Description)),
                    new TableColumn("注册公司",100,P.Path<MiniProgram>(o=>o.RegisteredCompany)),
                    new TableDateTimeColumn("最后使用时间",P.Path<MiniProgram>(o=>o.LastUseTime))

                }.SetOptions(o => o.EnabledSourceAppColumn = false);

                return view;
            }
        }

        /// <summary>
        /// 微信群数据视图
        /// </summary>
        public static TableViewService WeGroupViewConfig
        {
            // Builds the group table, the first of the three views whose double-click goes to
            // ViewConfig_RowDoubleClick.
            get
            {
                var view = new TableViewService();

                // nameof yields the string "WeGroupViewConfig", so renaming the property also
                // changes the view's Name.
                view.Name = nameof(WeGroupViewConfig);

                // Member totals are read through Members.Count and Members.DeletedCount, so one
                // Members object supplies both numbers. The owner column walks GroupOwner, then
                // User, then Account.
                view.Columns = new TableColumnCollection
                {
                    new TableImageColumn("头像",P.Path<Group>(o=>o.HeadPortraitNode)),
                    new TableColumn("昵称",150,P.Path<Group>(o=>o.NickName)),
                    new TableColumn("账号",100,P.Path<Group>(o=>o.Account)),
                    new TableColumn("成员数",60,P.Path<Group>(o=>o.Members.Count)),
                    new TableColumn("已删除成员数",50,P.Path<Group>(o=>o.Members.DeletedCount)),
                    new TableColumn("群公告",100,P.Path<Group>(o=>o.Notice)),
                    new TableColumn("备注名",65,P.Path<Group>(o=>o.RemarkName)),
                    new TableColumn("群主账号",-1,P.Path<Group>(o=>o.GroupOwner.User.Account))
                }.SetOptions(o => o.EnabledSourceAppColumn = false);

                // The command's type argument is the same tuple the handler takes: a CommandType,
                // a TreeNode and the row object. When a row is a Group, the handler takes its
                // Group branch.
                view.DoubleClickCommand = new Command<(CommandType type, TreeNode node, object obj)>(ViewConfig_RowDoubleClick);

                return view;
            }
        }

        /// <summary>
        /// Shared double-click handler for the group, friend-tag and chat tables. For a Group,
        /// FriendGroup or Chat row it builds the name the matching tree node carries and opens each
        /// item visited by ForEach whose Name equals it. If node is null, or no name matches,
        /// nothing happens.
        /// </summary>
        private static void ViewConfig_RowDoubleClick((CommandType type, TreeNode node, object obj) obj)
        {
            // Any CommandType other than DoubleClick returns at once, so only double-clicks open
            // anything.
            if (obj.type != CommandType.DoubleClick) return;

            // The three node checks are separate blocks, each guarding its own type test. A null
            // node therefore skips all of them, and a row that matched one block still goes on to
            // the later tests.
            if (obj.node != null)
            {
                // A group's node is matched on the string form of its ModelID alone, with nothing
                // appended.
                if (obj.obj is Group group)
                {
                    // ForEach does not stop at a match, so if several items share the name, each
                    // of them is opened.
                    obj.node.ForEach(item =>
                    {
                        // String == compares ordinally and is case-sensitive, so the node name
                        // must equal the ModelID text exactly.
                        if (item.Name == group.ModelID.ToString())
                            RegionService.GetInstance().Open(item);
                    });
                }
            }

            if (obj.node != null)
            {
                if (obj.obj is FriendGroup friendGroup)
                {
                    // The friend-tag key joins the text of ModelID, SourceApp and Deleted with no
                    // separator. For example, 42, A and False give "42AFalse". A null part is
                    // rendered as empty text by the interpolation.
                    var identifier = $"{friendGroup.ModelID.ToString()}{friendGroup.SourceApp}{friendGroup.Deleted}";

                    obj.node.ForEach(item =>
                    {
                        // Opens each item whose Name equals the composed key. Since
                        // RegionService.GetInstance is called per match, no service reference is
                        // kept between calls.
                        if (item.Name == identifier)
                            RegionService.GetInstance().Open(item);
                    });
                }
            }

            if (obj.node != null)
            {
                if (obj.obj is Chat chat)
                {
                    // The chat key is the ModelID text followed by UniqueModelID. For example, 7
                    // and abc give "7abc", and the double-click only has an effect if a tree item
                    // carries exactly that name.
                    var messsageid = $"{chat.ModelID.ToString()}{chat.UniqueModelID}";

                    obj.node.ForEach(item =>
                    {
                        // Matching and opening work as in the group and friend-tag blocks, with
                        // every match opened.
                        if (item.Name == messsageid)
                            RegionService.GetInstance().Open(item);
                    });
                }
            }
        }

        /// <summary>
        /// 好友标签数据视图
        /// </summary>
        public static TableViewService WeFriendGroupViewConfig
        {
            // Builds the friend-tag table. It is the second view wired to
            // ViewConfig_RowDoubleClick, which takes its FriendGroup branch for these rows.
            get
            {
                var view = new TableViewService();

                view.Name = nameof(WeFriendGroupViewConfig);

                // Two columns: the tag name and FriendsCount. The member count comes from that
                // property, not from counting a collection as the group table does.
                view.Columns = new TableColumnCollection
                {
                    new TableColumn("标签名称",100,P.Path<FriendGroup>(o=>o.Name)),
                    new TableColumn("成员数",100,P.Path<FriendGroup>(o=>o.FriendsCount))
                }.SetOptions(o => o.EnabledSourceAppColumn = false);

                // A new Command object is created on each read, so each returned view has its own
                // command, all pointing at the one static handler.
                view.DoubleClickCommand = new Command<(CommandType type, TreeNode node, object obj)>(ViewConfig_RowDoubleClick);

                return view;
            }
        }

        /// <summary>
        /// 会话数据视图
        /// </summary>
        public static TableViewService ChatViewConfig
        {
            // Builds the chat list table over Chat rows. Unlike the other two double-click views
            // it sets no Name, but its double-clicks still reach the Chat branch of the handler.
            get
            {
                var view = new TableViewService();

                // The deleted message count uses TableDeleteCountColumn with
                // SetDeleteMessageColumn applied to that column, while the plain message count
                // stays a TableColumn.
                view.Columns = new TableColumnCollection
                {
                    new TableImageColumn("头像",P.Path<Chat>(o=>o.HeadPortraitNode)),
                    new TableColumn("昵称",150,P.Path<Chat>(o=>o.NickName)),
                    new TableColumn("备注名",65,P.Path<Chat>(o=>o.RemarkName)),
                    new TableColumn("消息数量",100,P.Path<Chat>(o=>o.MessageCount)),
                    new TableDeleteCountColumn("删除消息数",100,P.Path<Chat>(o=>o.MessageDeletedCount)).SetDeleteMessageColumn()

                }.SetOptions(o => o.EnabledSourceAppColumn = false);

                view.DoubleClickCommand = new Command<(CommandType type, TreeNode node, object obj)>(ViewConfig_RowDoubleClick);

                return view;
            }
        }

        /// <summary>
        /// 消息数据视图
        /// </summary>
        public static ChatViewService WeMessageViewConfig
        {
            // Returns a ChatViewService rather than a TableViewService, with message rows whose
            // sender fields are read through o.Sender.
            get
            {
                var view = new ChatViewService();

                view.Name = nameof(WeMessageViewConfig);

                // Nickname and avatar use a single lambda through Sender. Account, remark name and
                // WeChat ID use the two-lambda form: the first lambda stops at Sender and the
                // second is typed on Friend. The content column shows UIContent, and IsRecall and
                // Way get 56 each.
                view.Columns = new TableColumnCollection
                {
                    new TableImageColumn("头像",P.Path<Message>(o=>o.Sender.HeadPortraitNode)),
                    new TableColumn("昵称",150,P.Path<Message>(o=>o.Sender.NickName)),
                    new TableColumn("账号",100,P.Path<Message,Friend>(o=>o.Sender,o=>o.CustomAccount)),
                    new TableColumn("备注名",65,P.Path<Message,Friend>(o=>o.Sender,o=>o.RemarkName)),
                    new TableColumn("方式",56,P.Path<Message>(o=>o.Way)),
                    new TableColumn("撤回",56,P.Path<Message>(o=>o.IsRecall)),
                    new TableColumn("消息内容",200,P.Path<Message>(o=>o.UIContent)),
                    new TableColumn("微信ID",100,P.Path<Message,Friend>(o=>o.Sender,o=>o.Account)),
                    new TableDateTimeColumn("时间",P.Path<Message>(o=>o.CreateTime))

                }.SetOptions(o => o.EnabledSourceAppColumn = false);

                return view;
            }
        }

        /// <summary>
        /// 群成员数据视图
        /// </summary>
        public static TableViewService GroupMemberViewConfig
        {
            // Builds the group member table. Each row is a GroupMember whose user details are
            // reached through o.User.
            get
            {
                var view = new TableViewService();
                
                // NickName, HeadPortraitNode and Account are read in one lambda through User.
                // CustomAccount, RemarkName, Gender and Signature use the split form with Friend
                // as the second type.
                view.Columns = new TableColumnCollection
                {
                    new TableImageColumn("头像",P.Path<GroupMember>(o=>o.User.HeadPortraitNode)),
                    new TableColumn("昵称",150,P.Path<GroupMember>(o=>o.User.NickName)),
                    new TableColumn("账号",100,P.Path<GroupMember,Friend>(o=>o.User,o=>o.CustomAccount)),
                    new TableColumn("微信ID",100,P.Path<GroupMember>(o=>o.User.Account)),
                    new TableColumn("备注名",65,P.Path<GroupMember,Friend>(o=>o.User,o=>o.RemarkName)),
                    new TableColumn("性别",55,P.Path<GroupMember,Friend>(o=>o.User,o=>o.Gender)),
                    new TableColumn("签名",100,P.Path<GroupMember,Friend>(o=>o.User,o=>o.Signature))
                }.SetOptions(o => o.EnabledSourceAppColumn = false);

                return view;
            }
        }

        /// <summary>
        /// 群红包数据视图
        /// </summary>
        public static TableViewService WeRedEnvelopeViewConfig
        {
            // Builds the red envelope table. Its rows are Message objects, and the envelope fields
            // come from their Content.
            get
            {
                var view = new TableViewService();

                view.Name = nameof(WeRedEnvelopeViewConfig);

                // Title, remark and status are read through RedEnvelopeContent and its Value. The
                // expiry column uses a three-type path, Message to RedEnvelopeContent to
                // RedEnvelope, ending at Expiration. Send time is the message's own CreateTime.
                view.Columns = new TableColumnCollection
                {
                    new TableImageColumn("头像",P.Path<Message>(o=>o.Sender.HeadPortraitNode)),
                    new TableColumn("昵称",150,P.Path<Message>(o=>o.Sender.NickName)),
                    new TableColumn("账号",100,P.Path<Message,Friend>(o=>o.Sender,o=>o.CustomAccount)),
                    new TableColumn("备注名",65,P.Path<Message,Friend>(o=>o.Sender,o=>o.RemarkName)),
                    new TableColumn("所属会话",150,P.Path<Message>(o=>o.OwnerChatName)),
                    new TableColumn("方式",56,P.Path<Message>(o=>o.Way)),
                    new TableColumn("标题",100,P.Path<Message,RedEnvelopeContent>(o=>o.Content,o=>o.Value.Title)),
                    new TableColumn("备注",200,P.Path<Message,RedEnvelopeContent>(o=>o.Content,o=>o.Value.Remark)),
                    new TableColumn("状态",65,P.Path<Message,RedEnvelopeContent>(o=>o.Content,o=>o.Value.Status)),
                    new TableColumn("微信ID",100,P.Path<Message>(o=>o.Sender.Account)),
                    new TableDateTimeColumn("发送时间",P.Path<Message>(o=>o.CreateTime)),
                    new TableDateTimeColumn("失效时间",P.Path<Message,RedEnvelopeContent,RedEnvelope>(o=>o.Content,o=>o.Value,o=>o.Expiration))

                }.SetOptions(o => o.EnabledSourceAppColumn = false);

                return view;
            }
        }

        /// <summary>
        /// 转账信息数据视图
        /// </summary>
        public static TableViewService WeTransferViewConfig
        {
            // Builds the transfer table over Message rows whose Content is read as
            // TransferContent.
            get
            {
                var view = new TableViewService();

                view.Name = nameof(WeTransferViewConfig);

                // The amount column shows MoneyOfString from the content's Value, so its text
                // comes from that property and not from a number formatted here. Both amount and
                // remark columns get 200.
                view.Columns = new TableColumnCollection
                {
                    new TableImageColumn("头像",P.Path<Message>(o=>o.Sender.HeadPortraitNode)),
                    new TableColumn("昵称",150,P.Path<Message>(o=>o.Sender.NickName)),
                    new TableColumn("账号",100,P.Path<Message,Friend>(o=>o.Sender,o=>o.CustomAccount)),
                    new TableColumn("备注名",65,P.Path<Message,Friend>(o=>o.Sender,o=>o.RemarkName)),
                    new TableColumn("所属会话",150,P.Path<Message>(o=>o.OwnerChatName)),
                    new TableColumn("方式",56,P.Path<Message>(o=>o.Way)),
                    new TableColumn("标题",100,P.Path<Message,TransferContent>(o=>o.Content,o=>o.Value.Title)),
                    new TableColumn("金额",200,P.Path<Message,TransferContent>(o=>o.Content,o=>o.Value.MoneyOfString)),
                    new TableColumn("转账说明",200,P.Path<Message,TransferContent>(o=>o.Content,o=>o.Value.Remark)),
                    new TableColumn("微信ID",100,P.Path<Message>(o=>o.Sender.Account)),
                    new TableDateTimeColumn("发送时间",P.Path<Message>(o=>o.CreateTime))

                }.SetOptions(o => o.EnabledSourceAppColumn = false);

                return view;
            }
        }

        /// <summary>
        /// 收藏夹
        /// </summary>
        public static FavoritesViewService WeFavoritesViewConfig
        {
            // Returns a FavoritesViewService. Beside its columns it carries a ChatConfig telling
            // the view where to find an avatar and a user name.
            get
            {
                var view = new FavoritesViewService();

                view.Name = nameof(WeFavoritesViewConfig);

                // Both header paths go through AppUserAccount, so every favorite row is labelled
                // with that account's portrait and nickname, not with the original sender's.
                view.Config= new ChatConfig
                {
                    HeadPortrait=P.Path<Favorites>(o=>o.AppUserAccount.HeadPortraitNode),
                    Username = P.Path<Favorites>(o => o.AppUserAccount.NickName)
                };

                // Three columns: the time added first, then the UINames and UIContents text
                // properties.
                view.Columns = new TableColumnCollection
                {
                    new TableDateTimeColumn("添加时间",P.Path<Favorites>(o=>o.CreateTime)),
                    new TableColumn("发送人",200,P.Path<Favorites>(o=>o.UINames)),
                    new TableColumn("收藏内容",200,P.Path<Favorites>(o=>o.UIContents))
                }.SetOptions(o => o.EnabledSourceAppColumn = false);

                return view;
            }
        }

        /// <summary>
        /// 朋友圈
        /// </summary>
        public static DynamicViewService WeDynamicViewConfig
        {
            // Builds the posts view as a DynamicViewService over Dynamic rows, with a ChatConfig
            // taken from the sender.
            get
            {
                var view = new DynamicViewService();

                view.Name = nameof(WeDynamicViewConfig);

                view.Config = new ChatConfig
                {
                    HeadPortrait = P.Path<Dynamic>(o => o.Sender.HeadPortraitNode),
                    Username = P.Path<Dynamic>(o => o.Sender.NickName)
                };

                // Like and comment totals come from Likers.Count and Comments.Count, so they
                // reflect the collections loaded on each row. The channel view reads stored
                // counters instead.
                view.Columns = new TableColumnCollection
                {
                    new TableImageColumn("头像",P.Path<Dynamic>(o=>o.Sender.HeadPortraitNode)),
                    new TableColumn("昵称",150,P.Path<Dynamic>(o=>o.Sender.NickName)),
                    new TableColumn("账号",100,P.Path<Dynamic,Friend>(o=>o.Sender,o=>o.CustomAccount)),
                    new TableColumn("备注名",65,P.Path<Dynamic,Friend>(o=>o.Sender,o=>o.RemarkName)),
                    new TableColumn("内容",200,P.Path<Dynamic>(o=>o.UIContents)),
                    new TableColumn("点赞数",65,P.Path<Dynamic>(o=>o.Likers.Count)),
                    new TableColumn("评论数",65,P.Path<Dynamic>(o=>o.Comments.Count)),
                    new TableColumn("微信ID",100,P.Path<Dynamic>(o=>o.Sender.Account)),
                    new TableDateTimeColumn("发送时间",P.Path<Dynamic>(o=>o.CreateTime))

                }.SetOptions(o => o.EnabledSourceAppColumn = false);

                return view;
            }
        }

        /// <summary>
        /// 视频号
        /// </summary>
        public static DynamicViewService WeFinderViewConfig
        {
            // Builds the channel view, reusing DynamicViewService and the same ChatConfig shape,
            // but over Finder rows.
            get
            {
                var view = new DynamicViewService();

                view.Name = nameof(WeFinderViewConfig);

                view.Config = new ChatConfig
                {
                    HeadPortrait = P.Path<Finder>(o => o.Sender.HeadPortraitNode),
                    Username = P.Path<Finder>(o => o.Sender.NickName)
                };

                // Twelve columns. The five statistics, likes, comments, reads, favorites and
                // forwards, are read straight from Finder properties. Forwards gets 100 while the
                // other four get 65.
                view.Columns = new TableColumnCollection
                {
                    new TableImageColumn("头像",P.Path<Finder>(o=>o.Sender.HeadPortraitNode)),
                    new TableColumn("昵称",150,P.Path<Finder>(o=>o.Sender.NickName)),
                    new TableColumn("账号",100,P.Path<Finder,Friend>(o=>o.Sender,o=>o.CustomAccount)),
                    new TableColumn("备注名",65,P.Path<Finder,Friend>(o=>o.Sender,o=>o.RemarkName)),
                    new TableColumn("内容",200,P.Path<Finder>(o=>o.UIContents)),
                    new TableColumn("点赞数",65,P.Path<Finder>(o=>o.LikesCount)),
                    new TableColumn("评论数",65,P.Path<Finder>(o=>o.CommentCount)),
                    new TableColumn("阅读量",65,P.Path<Finder>(o=>o.ReadCount)),
                    new TableColumn("收藏量",65,P.Path<Finder>(o=>o.FavCount)),
                    new TableColumn("转发量",100,P.Path<Finder>(o=>o.ForwardCount)),
                    new TableColumn("微信ID",100,P.Path<Finder>(o=>o.Sender.Account)),
                    new TableDateTimeColumn("发送时间",P.Path<Finder>(o=>o.CreateTime))

                }.SetOptions(o => o.EnabledSourceAppColumn = false);

                return view;
            }
        }

        /// <summary>
        /// 搜索一搜
        /// </summary>
        public static DynamicViewService SearchViewConfig
        {
            // Builds the search history view on DynamicViewService. It sets neither a Name nor a
            // ChatConfig, unlike the other two dynamic views.
            get
            {
                var view = new DynamicViewService();

                // Two columns over SearchRecord rows: the keyword and the search time.
                view.Columns = new TableColumnCollection
                {
                    new TableColumn("关键字",150,P.Path<SearchRecord>(o=>o.Keyword)),
                    new TableDateTimeColumn("搜索时间",P.Path<SearchRecord>(o=>o.CreateTime))

                }.SetOptions(o => o.EnabledSourceAppColumn = false);

                return view;
            }
        }

        /// <summary>
        /// 零钱
        /// </summary>
        public static TableViewService ChangeViewConfig
        {
            // Builds the balance table over Change rows, with the amount and phone number at width
            // 90 each.
            get
            {
                var view = new TableViewService();

                view.Columns = new TableColumnCollection
                {
                    new TableColumn("金额",90,P.Path<Change>(o=>o.Money)),
                    new TableColumn("手机号",90,P.Path<Change>(o=>o.PhoneNumber))
                }.SetOptions(o => o.EnabledSourceAppColumn = false);

                return view;
            }
        }

        /// <summary>
        /// 账单
        /// </summary>
        public static TableViewService BillRecordViewConfig
        {
            // Builds the bill table over BillRecord rows. The lambdas name their parameter b here,
            // with no effect on the columns.
            get
            {
                var view = new TableViewService();

                // CurrenState is used as spelled on BillRecord. The icon column reads IconNode,
                // and the time column reads Timestamp rather than a CreateTime property.
                view.Columns = new TableColumnCollection
                {
                    new TableImageColumn("头像",P.Path<BillRecord>(b=>b.IconNode)),
                    new TableColumn("交易单号",100,P.Path<BillRecord>(b=>b.TransferID)),
                    new TableColumn("商户单号",100,P.Path<BillRecord>(b=>b.OutTradeNo)),
                    new TableDateTimeColumn("交易时间",P.Path<BillRecord>(b=>b.Timestamp)),
                    new TableColumn("金额",100,P.Path<BillRecord>(b=>b.Fee)),
                    new TableColumn("账单编号",100,P.Path<BillRecord>(b=>b.BillID)),
                    new TableColumn("标题",150,P.Path<BillRecord>(b=>b.Title)),
                    new TableColumn("说明",55,P.Path<BillRecord>(b=>b.Remark)),
                    new TableColumn("当前状态",55,P.Path<BillRecord>(b=>b.CurrenState)),
                    new TableColumn("支付方式",130,P.Path<BillRecord>(b=>b.PayWayName))

                }.SetOptions(o =>
                {
                    // SetOptions here takes a statement lambda with one assignment, giving the
                    // same options as the one-line form in the other getters.
                    o.EnabledSourceAppColumn = false;
                });

                return view;
            }
        }

        /// <summary>
        /// 月账单
        /// </summary>
        public static TableViewService MonthBillRecordViewConfig
        {
            // Builds the monthly statistics table. Every column passes -1 as width.
            get
            {
                var view = new TableViewService();

                // The month and trade count columns are TableSizeColumn entries that each take two
                // paths: the raw value, Month or UserrollCount, and its UI form, UIMonth or
                // UIUserrollCount. Income, spending and unit are plain columns.
                view.Columns = new TableColumnCollection
                {
                    new TableColumn("年份",-1,P.Path<MonthStatistic>(b=>b.Year)),
                    new TableSizeColumn("月份",-1,P.Path<MonthStatistic>(b=>b.Month),P.Path<MonthStatistic>(b=>b.UIMonth)),
                    new TableColumn("收入",-1,P.Path<MonthStatistic>(b=>b.ReceiveFee)),
                    new TableColumn("支出",-1,P.Path<MonthStatistic>(b=>b.PayFee)),
                    new TableColumn("单位",-1,P.Path<MonthStatistic>(b=>b.FeeUnit)),
                    new TableSizeColumn("交易笔数",-1,P.Path<MonthStatistic>(b=>b.UserrollCount),P.Path<MonthStatistic>(b=>b.UIUserrollCount))

                }.SetOptions(o =>
                {
                    o.EnabledSourceAppColumn = false;
                });

                return view;
            }
        }

        /// <summary>
        /// 多媒体（图片）
        /// </summary>
        public static CustomViewService<ImageComponent> ImageResouceViewConfig
        {
            // Builds the image gallery view as a CustomViewService<ImageComponent>, constructed
            // with true.
            get
            {
                var view = new CustomViewService<ImageComponent>(true);

                view.Name = nameof(ImageResouceViewConfig);

                // The preview column shows the content's FilePathNode, and the last column shows
                // UIFilePathNode, so one file is reached through two different properties. Both go
                // through ImageContent.
                view.Columns = new TableColumnCollection
                {
                    new TableImageColumn("预览",100,P.Path<Message,ImageContent>(o=>o.Content,o=>o.Value.FilePathNode)),
                    new TableColumn("文件名称",100,P.Path<Message,ImageContent>(o=>o.Content,o=>o.Value.FileName)),
                    new TableColumn("发送方昵称",150,P.Path<Message>(o=>o.Sender.NickName)),
                    new TableColumn("账号",100,P.Path<Message,Friend>(o=>o.Sender,o=>o.CustomAccount)),
                    new TableColumn("备注名",65,P.Path<Message,Friend>(o=>o.Sender,o=>o.RemarkName)),
                    new TableColumn("所属会话",150,P.Path<Message>(o=>o.OwnerChatName)),
                    new TableColumn("方式",56,P.Path<Message>(o=>o.Way)),
                    new TableColumn("发送方微信ID",100,P.Path<Message>(o=>o.Sender.Account)),
                    new TableDateTimeColumn("发送时间",P.Path<Message>(o=>o.CreateTime)),
                    new TableColumn("路径",100,P.Path<Message,ImageContent>(o=>o.Content,o=>o.Value.UIFilePathNode))

                }.SetOptions(o =>
                {
                    // This options lambda also turns off EnabledTagColumn, as do the other media
                    // views that follow. The earlier getters leave that option alone.
                    o.EnabledSourceAppColumn = false;
                    o.EnabledTagColumn = false;
                });

                return view;
            }
        }

        /// <summary>
        /// 多媒体（视频）
        /// </summary>
        public static CustomViewService<VideoComponent> VideoResouceViewConfig
        {
            // Builds the video gallery view, the VideoComponent counterpart of the image view,
            // also constructed with true.
            get
            {
                var view = new CustomViewService<VideoComponent>(true);

                view.Name = nameof(VideoResouceViewConfig);

                // The preview uses TableVideoColumn at width 64 instead of an image column. All
                // other columns match the image view, read through VideoContent.
                view.Columns = new TableColumnCollection
                {
                    new TableVideoColumn("预览",64,P.Path<Message,VideoContent>(o=>o.Content,o=>o.Value.FilePathNode)),
                    new TableColumn("文件名称",100,P.Path<Message,VideoContent>(o=>o.Content,o=>o.Value.FileName)),
                    new TableColumn("发送方昵称",150,P.Path<Message>(o=>o.Sender.NickName)),
                    new TableColumn("账号",100,P.Path<Message,Friend>(o=>o.Sender,o=>o.CustomAccount)),
                    new TableColumn("备注名",65,P.Path<Message,Friend>(o=>o.Sender,o=>o.RemarkName)),
                    new TableColumn("所属会话",150,P.Path<Message>(o=>o.OwnerChatName)),
                    new TableColumn("方式",56,P.Path<Message>(o=>o.Way)),
                    new TableColumn("发送方微信ID",100,P.Path<Message>(o=>o.Sender.Account)),
                    new TableDateTimeColumn("发送时间",P.Path<Message>(o=>o.CreateTime)),
                    new TableColumn("路径",100,P.Path<Message,VideoContent>(o=>o.Content,o=>o.Value.UIFilePathNode))
                }.SetOptions(o => 
                {
                    o.EnabledSourceAppColumn = false;
                    o.EnabledTagColumn = false;
                });

                return view;
            }
        }

        /// <summary>
        /// 多媒体（音频）
        /// </summary>
        public static TableViewService AudioViewConfig
        {
            // Builds the audio table on a plain TableViewService, not a CustomViewService.
            get
            {
                var view = new TableViewService();

                view.Name = nameof(AudioViewConfig);

                // The file name comes first and the sender avatar second. The path column is a
                // TableAudioColumn over the content's FilePathNode and takes no width.
                view.Columns = new TableColumnCollection
                {
                    new TableColumn("文件名称",150,P.Path<Message,VoiceContent>(o=>o.Content,o=>o.Value.FileName)),
                    new TableImageColumn("发送方头像",P.Path<Message>(o=>o.Sender.HeadPortraitNode)),
                    new TableColumn("发送方昵称",150,P.Path<Message>(o=>o.Sender.NickName)),
                    new TableColumn("账号",100,P.Path<Message,Friend>(o=>o.Sender,o=>o.CustomAccount)),
                    new TableColumn("备注名",65,P.Path<Message,Friend>(o=>o.Sender,o=>o.RemarkName)),
                    new TableColumn("所属会话",150,P.Path<Message>(o=>o.OwnerChatName)),
                    new TableColumn("方式",56,P.Path<Message>(o=>o.Way)),
                    new TableColumn("发送方微信ID",100,P.Path<Message>(o=>o.Sender.Account)),
                    new TableDateTimeColumn("发送时间",P.Path<Message>(o=>o.CreateTime)),
                    new TableAudioColumn("路径",P.Path<Message,VoiceContent>(o=>o.Content,o=>o.Value.FilePathNode))

                }.SetOptions(o =>
                {
                    o.EnabledSourceAppColumn = false;
                    o.EnabledTagColumn = false;
                });

                return view;
            }
        }

        /// <summary>
        /// 多媒体（附件）
        /// </summary>
        public static TableViewService AttachmentViewConfig
        {
            // Builds the attachment table over Message rows whose Content is read as
            // AttachmentContent.
            get
            {
                var view = new TableViewService();

                view.Name = nameof(AttachmentViewConfig);

                // Adds a MimeType column after the file name. The path column shows UIFilePathNode
                // at width 150.
                view.Columns = new TableColumnCollection
                {
                    new TableColumn("文件名称",150,P.Path<Message,AttachmentContent>(o=>o.Content,o=>o.Value.FileName)),
                    new TableColumn("文件类型",100,P.Path<Message,AttachmentContent>(o=>o.Content,o=>o.Value.MimeType)),
                    new TableImageColumn("发送方头像",P.Path<Message>(o=>o.Sender.HeadPortraitNode)),
                    new TableColumn("发送方昵称",150,P.Path<Message>(o=>o.Sender.NickName)),
                    new TableColumn("账号",100,P.Path<Message,Friend>(o=>o.Sender,o=>o.CustomAccount)),
                    new TableColumn("备注名",65,P.Path<Message,Friend>(o=>o.Sender,o=>o.RemarkName)),
                    new TableColumn("所属会话",150,P.Path<Message>(o=>o.OwnerChatName)),
                    new TableColumn("方式",56,P.Path<Message>(o=>o.Way)),
                    new TableColumn("发送方微信ID",100,P.Path<Message>(o=>o.Sender.Account)),
                    new TableDateTimeColumn("发送时间",P.Path<Message>(o=>o.CreateTime)),
                    new TableColumn("路径",150,P.Path<Message,AttachmentContent>(o=>o.Content,o=>o.Value.UIFilePathNode))

                }.SetOptions(o =>
                {
                    o.EnabledSourceAppColumn = false;
                    o.EnabledTagColumn = false;
                });

                return view;
            }
        }

        /// <summary>
        /// 多媒体（名片）
        /// </summary>
        public static TableViewService BusinessCardViewConfig
        {
            // Builds the contact card table, listing both the shared card's details and the
            // sender's details for each message.
            get
            {
                var view = new TableViewService();

                view.Name = nameof(BusinessCardViewConfig);

                // Card fields come from BusinessCardContent and its Value. Region and Signature
                // use the three-type path ending at BusinessCard, while the other card fields use
                // the two-type form. The sender columns follow.
                view.Columns = new TableColumnCollection
                {
                    new TableColumn("账号",100,P.Path<Message,BusinessCardContent>(o=>o.Content,o=>o.Value.Account)),
                    new TableImageColumn("头像",100,P.Path<Message,BusinessCardContent>(o=>o.Content,o=>o.Value.HeadPortraitNode)),
                    new TableColumn("昵称",100,P.Path<Message,BusinessCardContent>(o=>o.Content,o=>o.Value.NickName)),
                    new TableColumn("性别",100,P.Path<Message,BusinessCardContent>(o=>o.Content,o=>o.Value.Gender)),
                    new TableColumn("地区",100,P.Path<Message,BusinessCardContent,BusinessCard>(o=>o.Content,o=>o.Value,o=>o.Region)),
                    new TableColumn("签名",100,P.Path<Message,BusinessCardContent,BusinessCard>(o=>o.Content,o=>o.Value,o=>o.Signature)),
                    new TableColumn("发送方昵称",150,P.Path<Message>(o=>o.Sender.NickName)),
                    new TableColumn("发送方账号",100,P.Path<Message,Friend>(o=>o.Sender,o=>o.CustomAccount)),
                    new TableColumn("所属会话",150,P.Path<Message>(o=>o.OwnerChatName)),
                    new TableColumn("方式",56,P.Path<Message>(o=>o.Way)),
                    new TableColumn("发送方微信ID",100,P.Path<Message>(o=>o.Sender.Account)),
                    new TableDateTimeColumn("发送时间",P.Path<Message>(o=>o.CreateTime))

                }.SetOptions(o =>
                {
                    o.EnabledSourceAppColumn = false;
                    o.EnabledTagColumn = false;
                });

                return view;
            }
        }

        /// <summary>
        /// 多媒体（链接）
        /// </summary>
        public static TableViewService LinkViewConfig
        {
            // Builds the link table with four columns, all at width -1, and no sender or time
            // columns.
            get
            {
                var view = new TableViewService();

                view.Name = nameof(LinkViewConfig);

                // The file path column reads UIFilePathNode and the link picture reads
                // FilePathNode, both from LinkContent's Value.
                view.Columns = new TableColumnCollection
                {
                    new TableColumn("标题",-1,P.Path<Message,LinkContent>(o=>o.Content,o=>o.Value.Title)),
                    new TableColumn("描述",-1,P.Path<Message,LinkContent>(o=>o.Content,o=>o.Value.Description)),
                    new TableColumn("文件路径",-1,P.Path<Message,LinkContent>(o=>o.Content,o=>o.Value.UIFilePathNode)),
                    new TableImageColumn("链接图片",-1,P.Path<Message,LinkContent>(o=>o.Content,o=>o.Value.FilePathNode))

                }.SetOptions(o =>
                {
                    o.EnabledSourceAppColumn = false;
                    o.EnabledTagColumn = false;
                });

                return view;
            }
        }

        /// <summary>
        /// 待办
        /// </summary>
        public static TableViewService TodoTaskViewConfig
        {
            get
            {
                var view = new TableViewService();

                view.Columns = new TableColumnCollection
                {
                    new TableColumn("内容",150,P.Path<TodoTask>(o=>o.Content)),
                    new TableDateTimeColumn("提醒时间",P.Path<TodoTask>(o=>o.ReminderTime)),
                    new TableColumn("发起人账号",100,P.Path<TodoTask>(o=>o.Sender.Account)),
                    new TableColumn("发起人昵称",100,P.Path<TodoTask>(o=>o.Sender.NickName))

                }.SetOptions(o => o.EnabledSourceAppColumn = false);

                return view;
            }
        }

        /// <summary>
        /// 日程
        /// </summary>
        public static TableViewService ReminderViewConfig
        {
            // Builds the schedule table over Reminder rows with three date-time columns: created,
            // start and end.
            get
            {
                var view = new TableViewService();

                // The attachment column walks Attachment, FilePathNode and AbsolutePath in one
                // lambda, so it shows the full path text of the schedule's attached file.
                view.Columns = new TableColumnCollection
                {
                    new TableColumn("日程ID",100,P.Path<Reminder>(o=>o.ReminderId)),
                    new TableColumn("标题",100,P.Path<Reminder>(o=>o.Title)),
                    new TableColumn("主题",100,P.Path<Reminder>(o=>o.Subject)),
                    new TableColumn("会议室",100,P.Path<Reminder>(o=>o.MeetingRoom)),
                    new TableColumn("发起者账号",100,P.Path<Reminder>(o=>o.Sender.Account)),
                    new TableDateTimeColumn("创建时间",P.Path<Reminder>(o=>o.CreateTime)),
                    new TableDateTimeColumn("开始时间",P.Path<Reminder>(o=>o.StartTime)),
                    new TableDateTimeColumn("结束时间",P.Path<Reminder>(o=>o.EndTime)),
                    new TableColumn("附件路径",100,P.Path<Reminder>(o=>o.Attachment.FilePathNode.AbsolutePath)),
                    new TableColumn("备注",100,P.Path<Reminder>(o=>o.Remark))

                }.SetOptions(o => o.EnabledSourceAppColumn = false);

                return view;
            }
        }
    }
}
