/*
 * Routes IM records into one WeChatInstance per source app and package, and from there into tree
 * builders for each account. WeChatModule groups each batch by SourceApp, skips records with an
 * empty SourceApp, and creates or reuses the instance for that app. The instance registers
 * accounts when UserAccount records arrive. Each account gets a regular node and a "恢复数据" node,
 * and the instance then hands the whole group to every registered account and to the cloud bill
 * component. Tree nodes are resolved lazily, and the shared lists and dictionary are only touched
 * under locks.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PA.InfraLib.Base;
using PA.InfraLib.Data;
using PA.InfraLib.ModelsV2.IM.WeChat;
using PA.InfraLib.ModelsV2.IM.WeChat.CSharp;
using PA.InfraLib.Utils;
using VALVAVEX.InfraLib.Base.Interface;
using VALVAVEX.InfraLib.VDisk;
using VALVAVEX.Modules.Comm;
using VALVAVEX.Modules.Media;
using VALVAVEX.Modules.WeChatComponent.BaseBill;
using VALVAVEX.Modules.WeChatComponent.Comm;
using VALVAVEX.Modules.WeChatComponent.ModuleInstances;
using VALVAVEX.Modules.WeChatComponent.WeChatModels;
using VALVAVEX.ModuleCommon.Common;
using VALVAVEX.ModuleCommon.Models;
using VALVAVEX.ModuleCommon.Services;
using VALVAVEX.ModuleCommon.ViewServices;
using VALVAVEX.ModuleCommon.Views;
using User = PA.InfraLib.ModelsV2.Base.User;
using System.Windows;
using LightKit.Navigator.Region;
using VALVAVEX.Resources;
using VALVAVEX.UICore.Controls;
using VALVAVEX.ModuleCommon.Views.Components;
using VALVAVEX.ModuleCommon.Components.ChatTemplates;
using PA.InfraLib.ModelsV2.IM;
using PA.InfraLib.ModelsV2.Messages;
using VALVAVEX.InfraLib.Anki;
using Message = PA.InfraLib.ModelsV2.Base.Message;

namespace VALVAVEX.Modules.WeChatComponent
{
    /// <summary>
    /// Holds the state for one source app within one package: its lazily found tree roots, the bill
    /// component and the account builders created so far.
    /// </summary>
    public class WeChatInstance
    {
        private readonly Lazy<TreeNode> _appRoot;
        private readonly Lazy<TreeNode> _mediaNode;
        private readonly Lazy<TreeNode> _billNode;
        private readonly CloudBillCompont _cloudBillCompont;
        private readonly List<WeChatUserAccountInstance> _userAccountInstances; 
        private readonly List<WeChatDeleteFtsInstance> _userAccountDeleteFtsInstances;
        private readonly TreeNodeStore _store;
        private readonly List<UserAccount> _userAccounts; 
        public WeChatInstance(CasePackage package, string sourceApp, TreeNodeStore store, WeChatModule weChatModule)
        {
            _store = store;
            // The app root is looked up under the package's source node by app name. The lambda
            // builds it from config when it is absent, with id sourceApp + PackageId; for example,
            // app "A" in package 7 gets "A7".
            _appRoot = new Lazy<TreeNode>(() => NodeService.GetInstance().Find(package, TreeNodeType.SourceNode, TreeNodeType.AppNode, sourceApp, () => Config.FindNode(package, store, sourceApp, sourceApp + package.Entity.PackageId)));
            _mediaNode = new Lazy<TreeNode>(() => _appRoot.Value.Find("多媒体", () => new TreeNode("多媒体", ResType.Pic_Other_144) { Priority = -1 }));
            _billNode = new Lazy<TreeNode>(() => NodeService.GetInstance().Find(package, TreeNodeType.SourceNode, TreeNodeType.CloudBillNode, sourceApp, () => Config.FindNode(package, store, sourceApp, sourceApp + package.Entity.PackageId)));
            // The bill component receives the Lazy itself, so the bill node is not resolved when
            // this instance is constructed.
            _cloudBillCompont = new CloudBillCompont(_billNode, _store, sourceApp);
            _userAccountInstances = new List<WeChatUserAccountInstance>();
            _userAccountInstances = new List<WeChatUserAccountInstance>();
            _userAccountDeleteFtsInstances = new List<WeChatDeleteFtsInstance>();
            _userAccounts = new List<UserAccount>();
        }

        /// <summary>
        /// Returns the cached builder whose UserAccount is == to the given one; otherwise it
        /// creates the account's node pair, attaches the account record and caches the new builder.
        /// </summary>
        public WeChatUserAccountInstance FindUserAccountInstance(CasePackage package, UserAccount userAccount, TreeNodeStore store, string key)
        {
            lock (_userAccountInstances)
            {
                var inst = _userAccountInstances.FirstOrDefault(o => o.UserAccount == userAccount);
                if (inst != null)
                    return inst;

                // The node id joins Account, key and CustomAccount; for example, "a1" + "App" +
                // "c" gives "a1Appc", and null parts add nothing.
                var id = userAccount.Account + key + userAccount.CustomAccount;
                // Display name: nickname "Tom" with account "a1" gives "Tom(a1)", and an empty
                // nickname gives just "a1".
                var usernodename = string.IsNullOrEmpty(userAccount.NickName) ? userAccount.Account : userAccount.NickName + "(" + userAccount.Account + ")";

                var userNode = _appRoot.Value.Find(id, () => Config.FindNode(package, store["Account"], usernodename, id));
                var accountNode = userNode.Find(id + "账号信息", () => Config.FindNode(package, store["Account"]["Child"], "账号信息", id));
                // This runs only on the creating path, so the record is added to the info node
                // once for each distinct account object.
                accountNode.DataContext.Add(userAccount);
                inst = new WeChatUserAccountInstance(package, userAccount, userNode, store);

                _userAccountInstances.Add(inst);
                return inst;
            }
        }

        /// <summary>
        /// Mirrors FindUserAccountInstance, but the "恢复数据" suffix on both the id and the label
        /// keeps this node apart from the regular node of the same account.
        /// </summary>
        public WeChatDeleteFtsInstance FindUserDeleteFtsInstance(CasePackage package, UserAccount userAccount, TreeNodeStore store, string key)
        {
            lock (_userAccountDeleteFtsInstances)
            {
                var inst = _userAccountDeleteFtsInstances.FirstOrDefault(o => o.UserAccount == userAccount);
                if (inst != null)
                    return inst;

                var id = userAccount.Account + key + userAccount.CustomAccount + "恢复数据" ;
                var usernodename = string.IsNullOrEmpty(userAccount.NickName) ? userAccount.Account : userAccount.NickName + "(" + userAccount.Account + ")";

                var userNode = _appRoot.Value.Find(id, () => Config.FindNode(package, store["Account"], usernodename + "(恢复数据)", id));
                var accountNode = userNode.Find(id + "账号信息", () => Config.FindNode(package, store["Account"]["Child"], "账号信息", id));
                accountNode.DataContext.Add(userAccount);
                inst = new WeChatDeleteFtsInstance(package, userAccount, userNode, store);

                _userAccountDeleteFtsInstances.Add(inst);
                return inst;
            }
        }
        /// <summary>
        /// Ignores non-IM batches. A UserAccount batch first registers its accounts, so the new
        /// builders already receive that same batch in the loops below.
        /// </summary>
        public void NotifyData(List<PA.InfraLib.Interface.IModel> models, PA.InfraLib.DescripCategories categories, Type type, CasePackage package, string key)
        {
            if (categories != PA.InfraLib.DescripCategories.IM)
                return;
            if (type == typeof(UserAccount))
            {
                foreach (var userinstance in models.OfType<UserAccount>())
                {
                    FindUserAccountInstance(package, userinstance, _store, key);
                    FindUserDeleteFtsInstance(package, userinstance, _store, key);
                    _userAccounts.Add(userinstance);
                }
            }
            // Every account instance receives the app's whole group along with its type, not just
            // the records of its own account.
            lock (_userAccountInstances)
            {
                // Enumerating under the lock stops a concurrent registration from changing the
                // list mid-loop, which would make List enumeration throw.
                foreach (var _accountInstance in _userAccountInstances)
                    _accountInstance.RootNodeInstance.Process(models, type);
            }
            lock (_userAccountDeleteFtsInstances)
                foreach (var _deleteFtsInstance in _userAccountDeleteFtsInstances)
                    _deleteFtsInstance.RootNodeInstance.Process(models, type);
            // Bills are offered every group together with its category and type.
            _cloudBillCompont.LoadModelsByType(models, categories, type, package);
        }
    }


    /// <summary>
    /// Module registered for the IM category. It keeps one WeChatInstance per app and package pair,
    /// and they all share the module's Store.
    /// </summary>
    public class WeChatModule : ModuleBase
    {
        /// <summary>
        /// Keyed by app name + PackageId; for example, app "A" in package 3 maps to "A3".
        /// </summary>
        private readonly Dictionary<string, WeChatInstance> _weChatDic = new Dictionary<string, WeChatInstance>();
        public WeChatModule() : base(PA.InfraLib.DescripCategories.IM)
        {
            Store = Config.GetStore(this);
        }
        public override void NotifyData(CasePackage package, PA.InfraLib.DescripCategories categories, List<PA.InfraLib.Interface.IModel> models, Type type)
        {
            // Records are grouped by source app; each app instance is passed only its own group.
            var pgroups = models.GroupBy(o => o.SourceApp);
            foreach (var group in pgroups)
            {
                if (string.IsNullOrEmpty(group.Key))
                    continue;
                // The group key, the app name, becomes the key argument that goes into each
                // account's node id.
                GetWeChatInstance(group.Key, package).NotifyData(group.ToList(), categories, type, package, group.Key);
            }
        }

        private WeChatInstance GetWeChatInstance(string appName, CasePackage package)
        {
            lock (_weChatDic)
            {
                // Check and insert happen inside one lock, so two threads cannot both create an
                // instance for the same key.
                if (!_weChatDic.TryGetValue(appName + package.Entity.PackageId, out WeChatInstance weChatInstance))
                    _weChatDic.Add(appName + package.Entity.PackageId, weChatInstance = new WeChatInstance(package, appName
                        , Store, this));
                return weChatInstance;
            }
        }
    }
}
