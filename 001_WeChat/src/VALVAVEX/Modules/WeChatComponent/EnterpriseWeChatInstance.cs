/*
 * Maps incoming enterprise WeChat model batches onto one app node and a subtree for each account.
 * The app root node is resolved lazily on first use. Each account found in a UserAccount batch
 * gets one cached EnterpriseWeChatUserInstance with its own node. Every batch is then forwarded to
 * all cached instances under the same lock that guards the cache.
 */
using System;
using PA.InfraLib;
using PA.InfraLib.Data;
using PA.InfraLib.Interface;
using System.Collections.Generic;
using System.Linq;
using VALVAVEX.ModuleCommon.Models;
using VALVAVEX.ModuleCommon.Services;
using VALVAVEX.Modules.WeChatComponent.EnterpriseWeChat;
using PA.InfraLib.ModelsV2.IM.WeChat;

namespace VALVAVEX.Modules.WeChatComponent
{
    public class EnterpriseWeChatInstance
    {
        private readonly Lazy<TreeNode> _appRoot;
        private readonly List<EnterpriseWeChatUserInstance> _userAccountInstances;

        private readonly TreeNodeStore _store;
        private readonly List<UserAccount> _userAccounts;

        public EnterpriseWeChatInstance(CasePackage package, string sourceApp, TreeNodeStore store)
        {
            _store = store;
            // Lazy defers the NodeService lookup until an account first needs the root; the
            // fallback labels the node with sourceApp and keys it by sourceApp plus the package
            // id.
            _appRoot = new Lazy<TreeNode>(() => NodeService.GetInstance().Find(package, TreeNodeType.MainFunction, TreeNodeType.FileSource, sourceApp, () => Config.FindNode(package, store, sourceApp, sourceApp + package.Entity.PackageId)));
            _userAccountInstances = new List<EnterpriseWeChatUserInstance>();
            _userAccounts = new List<UserAccount>();
        }

        public EnterpriseWeChatUserInstance FindUserAccountInstance(CasePackage package, UserAccount userAccount, TreeNodeStore store, string key)
        {
            lock (_userAccountInstances)
            {
                var result = _userAccountInstances.FirstOrDefault(o => o.UserAccount == userAccount);
                if (result != null)
                    return result;

                // Example: Account "a1", key "k" and CustomAccount "c" give id "a1kc"; a nickname
                // "N" gives the header "N(a1)", and an empty one gives just "a1".
                var id = userAccount.Account + key + userAccount.CustomAccount;
                var userNodeName = string.IsNullOrEmpty(userAccount.NickName) ? userAccount.Account : userAccount.NickName + "(" + userAccount.Account + ")";
                var root = _appRoot.Value.Find(id, () => Config.FindNode(package, store["Account"], userNodeName, id));
                var account = root.Find(id + "账号信息", () => Config.FindNode(package, store["Account"]["Child"], "账号信息", id));
                // The account is attached to the account-info node only when its instance is first
                // built, since a cached match returns above.
                account.DataContext.Add(userAccount);
                result = new EnterpriseWeChatUserInstance(package, userAccount, root, store);
                _userAccountInstances.Add(result);
                return result;
            }
        }

        public void NotifyData(List<IModel> models, DescripCategories categories, Type type, CasePackage package, string key)
        {
            // Only enterprise data is handled. Any other category is dropped before any node
            // is touched.
            if (categories != DescripCategories.EnterpriseWeChat)
                return;

            // Accounts are registered before the forwarding loop, so a new account's instance also
            // receives the batch that created it.
            if (type == typeof(UserAccount))
            {
                foreach (var o in models.OfType<UserAccount>())
                {
                    _ = FindUserAccountInstance(package, o, _store, key);
                    _userAccounts.Add(o);
                }
            }
            // Every user instance receives the app's whole group. Each instance's
            // RootNodeInstance.Process decides what belongs to it.
            lock (_userAccountInstances)
            {
                foreach (var o in _userAccountInstances)
                    o.RootNodeInstance.Process(models, type);
            }
        }

    }
}
