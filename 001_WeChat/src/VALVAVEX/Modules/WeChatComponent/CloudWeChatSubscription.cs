/*
 * Module for the WeChat subscription category that places Note models into a tree of per-source
 * child nodes shown as a note table. The constructor builds Store through GetStore, whose root
 * factory makes the subscription root and whose NoteV2 sub-store makes children that carry the
 * NoteViewConfig table view. NotifyData groups notes by SourceApp and adds each group to a child
 * found under the root that FindRoot resolves through NodeService.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using LightKit.Binder.Contracts;
using LightKit.Composition;
using VALVAVEX.Helper;
using PA.InfraLib;
using PA.InfraLib.Data;
using PA.InfraLib.Interface;
using PA.InfraLib.ModelsV2.Note;
using VALVAVEX.ModuleCommon;
using VALVAVEX.ModuleCommon.Common;
using VALVAVEX.ModuleCommon.ModuleAttribute;
using VALVAVEX.ModuleCommon.Models;
using VALVAVEX.ModuleCommon.Views;
using VALVAVEX.ModuleCommon.ViewServices;
using VALVAVEX.ModuleCommon.ViewServices.Configs;
using VALVAVEX.Resources;
using VALVAVEX.UICore.Extensions;

namespace VALVAVEX.Modules.WeChatComponent
{
    public class CloudWeChatSubscription : ModuleBase
    {


        public CloudWeChatSubscription() : base(DescripCategories.WeChatSubscription)
        {
            Store = GetStore(this);
        }
        public override void NotifyData(CasePackage package, DescripCategories categories, List<PA.InfraLib.Interface.IModel> models, Type type)
        {
            var noteList = models.OfType<Note>();
            if (noteList.Any())
            {
                // Notes with a null SourceApp share one child under a fixed local label, which
                // serves as both the Find key and the header; sources "A" and null give two
                // children.
                noteList.GroupBy(p => p.SourceApp).ToList().ForEach(o =>
                {
                    var root = FindRoot(package);
                    var node = root.Find(o.Key ?? "本地", () => FindChildNode(Store["NoteV2"], package, o.Key ?? "本地"));
                    node.DataContext.AddRange(o.ToArray());
                });
            }

        }

        /// <summary>
        /// The root is looked up through NodeService under the WeChatSubscribers type, with the
        /// store's root factory as the fallback.
        /// </summary>
        private TreeNode FindRoot(CasePackage package)
        {
            return NodeService.Find(package, TreeNodeType.WeChatSubscribers, "微信订阅号", () => Store.Get(package));
        }

        private TreeNode FindChildNode(TreeNodeStore store, CasePackage package, string key)
        {
            // The source key doubles as the visible header.
            var node = store.Get(package, key);
            node.Header = key;
            return node;
        }

        public static TreeNodeStore GetStore(CloudWeChatSubscription cloudWeChatSubscription)
        {
            return new TreeNodeStore(cloudWeChatSubscription, () => new TreeNode("微信订阅号", ResType.WeChatFriendNotes))
            {
                ["NoteV2"] = new TreeNodeStore(() => new TreeNode("微信订阅号", ResType.WeChatFriendNotes)
                {
                    ViewService = NoteViewConfig,
                })
            };
        }

        /// <summary>
        /// Expression-bodied, so each access builds a new TableViewService with four columns:
        /// title, content, HTML content and creation time.
        /// </summary>
        internal static TableViewService NoteViewConfig => new TableViewService()
        {
            Name = "NoteViewConfig",
            Columns = new TableColumnCollection
            {
                new TableColumn("标题",-1,PathUtil.P.Path<Note>(o=>o.Title)),
                new TableColumn("内容",-1,PathUtil.P.Path<Note>(o=>o.Content)),
                new TableColumn("网页内容",-1,PathUtil.P.Path<Note>(o=>o.HtmlContent)),
                new TableDateTimeColumn("创建时间",PathUtil.P.Path<Note>(o=>o.CreateTime)),
            }
        };
    }
}
