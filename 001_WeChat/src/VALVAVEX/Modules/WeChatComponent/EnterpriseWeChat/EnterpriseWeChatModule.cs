/*
 * Routes enterprise WeChat case data to cached instances, one per app and package, and builds each
 * user account's navigation tree. The module drops batches for other categories, groups the models
 * by source app, and forwards each group to the instance for that app and package. It creates that
 * instance on first use and hands it the module's store. The user instance builds a fixed set of
 * child nodes under the account root, each pairing a view config with a data-processing action
 * filtered to this account's records.
 */
using PA.InfraLib;
using PA.InfraLib.Interface;
using VALVAVEX.ModuleCommon.Services;
using VALVAVEX.Resources;
using System;
using System.Collections.Generic;
using System.Linq;


using VALVAVEX.ModuleCommon.ViewServices;

using VALVAVEX.ModuleCommon.WebSite;
using PA.InfraLib.ModelsV2;
using VALVAVEX.ModuleCommon.Models;
using VALVAVEX.ModuleCommon.BasicViewService;

using PA.InfraLib.Data;
using VALVAVEX.ModuleCommon.Common;
using System.Windows;
using PA.InfraLib.ModelsV2.IM.WeChat;
using PA.InfraLib.ModelsV2.Base;
using Friend = PA.InfraLib.ModelsV2.IM.WeChat.Friend;

namespace VALVAVEX.Modules.WeChatComponent.EnterpriseWeChat
{
    /// <summary>
    /// 企业微信APP模块
    /// </summary>
    public class EnterpriseWeChatModule : ModuleBase
    {
        /// <summary>
        /// Cache of app instances, keyed by the app name concatenated with the package id; reads
        /// and writes happen only inside the lock in GetWeChatInstance.
        /// </summary>
        private readonly Dictionary<string, EnterpriseWeChatInstance> _weChatDic = new Dictionary<string, EnterpriseWeChatInstance>();
        public EnterpriseWeChatModule() : base(DescripCategories.EnterpriseWeChat)
        {
            // The store is resolved once here and handed to every instance created later, so all
            // instances of this module share it.
            Store = Config.GetStore(this);
        }

        public override void NotifyData(CasePackage package, DescripCategories categories, List<IModel> models, Type type)
        {
            // Batches for any other category are ignored so that shared notifications reach only
            // this module's data.
            if (categories != DescripCategories.EnterpriseWeChat) return;

            foreach (var group in models.GroupBy(o => o.SourceApp))
            {
                // Models whose SourceApp is null or empty are dropped and never reach an instance.
                if (string.IsNullOrEmpty(group.Key))
                    continue;

                // Each app gets its own call with only its models; a batch from two apps leads to
                // two calls on two different instances.
                GetWeChatInstance(group.Key, package).NotifyData(group.ToList(), categories, type, package, group.Key);
            }
        }

        private EnterpriseWeChatInstance GetWeChatInstance(string appName, CasePackage package)
        {
            // The lock makes the lookup and the add one step, so concurrent notifications for the
            // same key end up sharing a single instance.
            lock (_weChatDic)
            {
                // For example, app "A" in a package whose id is 7 uses the key "A7"; a later batch
                // for the same pair reuses that instance.
                if (!_weChatDic.TryGetValue(appName + package.Entity.PackageId, out var o))
                    _weChatDic.Add(appName + package.Entity.PackageId, o = new EnterpriseWeChatInstance(package, appName, Store));

                return o;
            }
        }
    }

    /// <summary>
    /// 企业微信APP用户实例
    /// </summary>
    public sealed class EnterpriseWeChatUserInstance : BaseInstance
    {
        /// <summary>
        /// Builds the account's subtree right away; Init is called once on the finished tree.
        /// </summary>
        public EnterpriseWeChatUserInstance(CasePackage package,UserAccount userAccount, TreeNode userAccountRoot, TreeNodeStore store)
        {
            this.UserAccount = userAccount;
            this.UserAccountRoot = userAccountRoot;
            // The identifier combines the account, the source app and the model id, and it is
            // passed to each data processor to tell this account's nodes apart.
            this.id = UserAccount.Account + UserAccount.SourceApp + UserAccount.ModelID;
            this.Store = store;


            // The friend-chat filters use a type pattern, so messages with a null Friend match no
            // typed chat node. Those messages, and group messages with a null Group, land under
            // the unknown-messages node instead.
            RootNodeInstance = new TreeNodeInstance(UserAccountRoot)
            {
                new TreeNodeInstance("登录设备", ResType.弹窗菜单, WeChatViewConfig.LoginDeviceViewConfig)
                {
                   // Each filter compares AppUserAccount with this instance's account, so every
                   // node shows only records that belong to this user.
                   DataProcAction = LoginDeviceProc(package, o=>o.AppUserAccount == this.UserAccount)
                },
                new TreeNodeInstance("好友", ResType.左边菜单, WeChatViewConfig.FriendViewConfig)
                {
                   DataProcAction = FriendProc(package, o=>o.AppUserAccount == this.UserAccount&& o.Type== FriendType.个人微信, id,  FriendType.个人微信)
                },
                new TreeNodeInstance("群组", ResType.左边菜单, WeChatViewConfig.WeGroupViewConfig)
                {
                   DataProcAction = GroupProc(package, o=>o.AppUserAccount == this.UserAccount && o.IsSave, id, true)
                },
                new TreeNodeInstance("好友聊天", ResType.微信A, WeChatViewConfig.ChatViewConfig)
                {
                   DataProcAction = FriendMessageProc(package, o=>o.AppUserAccount == this.UserAccount &&(o.Friend is Friend f) && (f.Type == FriendType.个人微信 || f.Type == FriendType.企业用户) , id,"好友聊天")
                },
                new TreeNodeInstance("群组聊天", ResType.微信A, WeChatViewConfig.ChatViewConfig)
                {
                   DataProcAction = GroupMessageProc(package, o=>o.AppUserAccount == this.UserAccount && o.Group != null, id,"群组聊天")
                },
                new TreeNodeInstance("公众号聊天", ResType.微信A, WeChatViewConfig.ChatViewConfig)
                {
                   DataProcAction = FriendMessageProc(package, o=>o.AppUserAccount == this.UserAccount&& (o.Friend is Friend f ) && f.Type == FriendType.公众号, id,"公众号聊天")
                },
                new TreeNodeInstance("陌生人聊天", ResType.微信A, WeChatViewConfig.ChatViewConfig)
                {
                   DataProcAction = FriendMessageProc(package, o=>o.AppUserAccount == this.UserAccount && (o.Friend is Friend f) && f.Type == FriendType.未知, id,"陌生人聊天")
                },
                new TreeNodeInstance("未分组", ResType.微信A, WeChatViewConfig.ChatViewConfig)
                {
                   DataProcAction = FriendMessageProc(package, o=>o.AppUserAccount == this.UserAccount && (o.Friend is Friend f) && f.Type == FriendType.未知好友, id,"未分组")
                },
                new TreeNodeInstance("未知消息", ResType.主页, WeChatViewConfig.WeMessageViewConfig)
                {
                   DataProcAction = MessageProc<PA.InfraLib.ModelsV2.Base.Message>(package, o=>o.AppUserAccount == this.UserAccount && 
                   ((o is FriendMessage fm && fm.Friend == null) ||
                   (o is GroupMessage gm && gm.Group == null)), store["Account"]["Chat"], id,"未知消息")
                },
                 new TreeNodeInstance("待办事项", ResType.事件, WeChatViewConfig.TodoTaskViewConfig)
                {
                   DataProcAction = DataProcFactory.Default<PA.InfraLib.Pub.ModelsV2.IM.WeChat.EnterpriseWeChat.TodoTask>(package,o=>o.AppUserAccount == this.UserAccount, store["Account"]["TodoTask"], id+"待办事项")
                },
                 new TreeNodeInstance("日程信息", ResType.事件, WeChatViewConfig.ReminderViewConfig)
                {
                   DataProcAction = DataProcFactory.Default<PA.InfraLib.Pub.ModelsV2.IM.WeChat.EnterpriseWeChat.Reminder>(package,o=>o.AppUserAccount == this.UserAccount, store["Account"]["Reminder"], id+"日程信息")
                }
            }.Init();
        }
    }


}
