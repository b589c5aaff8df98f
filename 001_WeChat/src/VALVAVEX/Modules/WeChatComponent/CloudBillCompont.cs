/*
 * Files bill records and monthly bill statistics from a model list into a per-account tree under a
 * lazily resolved root, and maps bill type strings to icons. LoadModelsByType runs two passes:
 * each BillRecord goes into its account's bill node, and each MonthStatistic goes into a per-year
 * child of that account's month-bill node. Nodes are reached through chained Find calls whose
 * factories build nodes from the shared TreeNodeStore, keyed by account, and by sourceApp for the
 * bill and year nodes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PA.InfraLib.Data;
using PA.InfraLib.ModelsV2.IM.WeChat.Cloud;
using VALVAVEX.ModuleCommon.Models;

namespace VALVAVEX.Modules.WeChatComponent
{
    public class CloudBillCompont
    {
        /// <summary>
        /// Keys are bill type strings; GetIcon falls back to Transfer for any key not listed here.
        /// </summary>
        public readonly static Dictionary<string, VALVAVEX.Resources.ResType> icons = new Dictionary<string, VALVAVEX.Resources.ResType>()
        {
            { "转账",VALVAVEX.Resources.ResType.Transfer},
            { "红包",VALVAVEX.Resources.ResType.RedPacky},
            { "退款",VALVAVEX.Resources.ResType.Paysign},
        };

        /// <summary>
        /// Kept lazy so the root is resolved only when LoadModelsByType first reads Value.
        /// </summary>
        private readonly Lazy<TreeNode> root;
        private readonly TreeNodeStore store;
        private readonly string id;

        public CloudBillCompont(TreeNode root)
        {
            this.root = new Lazy<TreeNode>(() => root);
        }

        public CloudBillCompont(Lazy<TreeNode> lazyRoot, TreeNodeStore _store,string sourceApp)
        {
            this.root = lazyRoot;
            store = _store;
            this.id = sourceApp;
        }

        public void LoadModelsByType(List<PA.InfraLib.Interface.IModel> models, PA.InfraLib.DescripCategories categorie, Type type, CasePackage package)
        {
            var cloudBillRecords = models.OfType<BillRecord>();
            // Sorting by Timestamp fills each bill node's DataContext in chronological order;
            // records without an account go under a fixed default account key.
            foreach (var it in cloudBillRecords.OrderBy(p => p.Timestamp))
            {
                var userid = it.AppUserAccount?.Account ?? "默认账号";
                var billNode = root.Value
                    .Find(userid, () => Config.FindNode(package, store["Account"], userid, userid))
                    .Find("账单", () => Config.FindNode(package, store["Account"]["Bill"], id));
                billNode.DataContext.Add(it);
            }

            var monthCloudBillRecords = models.OfType<MonthStatistic>();
            if (monthCloudBillRecords.Any())
            {
                // Grouping by Year gives one child per year under each account's month-bill node,
                // with items ordered by UIMonth. An empty year gets a placeholder header but is
                // still keyed by id plus the empty key; for example, id "a" and Year "b" give key
                // "ab".
                monthCloudBillRecords.GroupBy(p => p.Year).ToList().ForEach(o =>
                {
                    var header = string.IsNullOrEmpty(o.Key) ? "未知年份" : o.Key;
                    var childs = o.OrderBy(p => p.UIMonth);
                    foreach (var item in childs)
                    {
                        var userid = item.AppUserAccount?.Account ?? "默认账号";
                        root.Value
                        .Find(userid, () => Config.FindNode(package, store["Account"], userid, userid))
                        .Find("月账单", () => Config.FindNode(package, store["Account"]["MonthBill"], userid))
                        .Find(id + o.Key, () => CustomeNode(package, store["Account"]["MonthBill"]["ChildMonthBill"], header, id + o.Key, Resources.ResType.PayBuy))
                        .DataContext.Add(item);
                    }

                });
            }
        }

        /// <summary>
        /// Gets the node for key from the given store, then applies the header and icon to it; the
        /// store parameter hides the field of the same name.
        /// </summary>
        public TreeNode CustomeNode(CasePackage package, TreeNodeStore store, string header, string key, Resources.ResType icon)
        {
            var node = store.Get(package, key);
            node.Header = header;
            node.SetIcon(icon);
            return node;
        }

        /// <summary>
        /// Null, empty or unlisted keys all yield Transfer; for example, "红包" gives RedPacky.
        /// </summary>
        public static Resources.ResType GetIcon(string key)
        {
            if (!string.IsNullOrEmpty(key))
            {
                if (icons.ContainsKey(key))
                {
                    return icons[key];
                }
                else
                {
                    return Resources.ResType.Transfer;
                }
            }
            else
            {
                return Resources.ResType.Transfer;
            }
        }
    }
}
