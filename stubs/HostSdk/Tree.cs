// Stands for the host program's SDK: the case tree (nodes, node templates, module instances), its services and module base.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using PA.InfraLib;
using PA.InfraLib.Data;
using PA.InfraLib.Interface;
using VALVAVEX.ModuleCommon.Common;
using VALVAVEX.ModuleCommon.Models;
using VALVAVEX.ModuleCommon.Services;
using VALVAVEX.ModuleCommon.ViewServices;
using VALVAVEX.Resources;

namespace VALVAVEX.Resources
{
    public enum ResType
    {
        AF_Friend, AF_Group, AnnexResource, Apple笔记, Bill, Change, Chat, ChatRecord, CompanyWeChat, CompanyWeChatColour,
        Contact, CreditCard, Favorite, Field_Audio, Field_File, Field_Link, Field_Photo, Field_Video, File16_Chat, File16_Group,
        File16_Interest, MobilePhone, NewsBoard, OA归档目录, PayBuy, Paysign, PhoneDevice, Pic_Other_129, Pic_Other_144, Pyq,
        ReceivePayment, RedEnvelope, RedPacky, ScheduleInfo, SearchRecord, Transaction, Transfer, UI_ICO_ATTACHMENT_BANK,
        UI_ICO_CHANGE, UI_ICO_CHAT, UI_ICO_COLLECT, UI_ICO_CONTACT, UI_ICO_FACE_BOOK, UI_ICO_RED, UI_ICO_SEARCH,
        UI_ICO_SETTINGS_Device, UI_ICO_SPLIT_BILL, UI_ICO_TAG, UI_ICO_TRANSFER, UI_ICO_UNKNOWN, UserAccount, WeChatFriendNotes,
        Weixin共享, Weixin名片, Weixin媒体, Weixin朋友圈, Weixin本地搜索, Weixin登录设备, Weixin群收款, Weixin联系人, Weixin转账,
        Weixin银行卡, Weixin零钱, Wxvideo, 主页, 事件, 左边菜单, 弹窗菜单, 微信A, 微信红包, 提取数据, 文件
    }

    public static class Res
    {
        public static Uri Get(ResType type) => new Uri($"pack://application:,,,/VALVAVEX.Resources;component/Images/{type}.png");
    }
}

namespace VALVAVEX.Helper
{
    /// <summary>Property paths for table columns, e.g. o => o.Sender.NickName gives "Sender.NickName".</summary>
    public static class P
    {
        public static string Path<T>(Expression<Func<T, object>> path) => Of(path.Body);
        public static string Path<T1, T2>(Expression<Func<T1, object>> p1, Expression<Func<T2, object>> p2) => Of(p1.Body) + "." + Of(p2.Body);
        public static string Path<T1, T2, T3>(Expression<Func<T1, object>> p1, Expression<Func<T2, object>> p2, Expression<Func<T3, object>> p3) => Path(p1, p2) + "." + Of(p3.Body);

        private static string Of(Expression e)
        {
            if (e is UnaryExpression u) return Of(u.Operand);
            if (e is MemberExpression m && !(m.Expression is ParameterExpression)) return Of(m.Expression) + "." + m.Member.Name;
            if (e is MemberExpression last) return last.Member.Name;
            throw new ArgumentException("Not a property path: " + e);
        }
    }

    public static class PathUtil
    {
        public static class P
        {
            public static string Path<T>(Expression<Func<T, object>> path) => Helper.P.Path(path);
        }
    }
}

namespace VALVAVEX.ModuleCommon.Models
{
    public enum TreeNodeType { MainFunction, FileSource, SourceNode, AppNode, CloudBillNode, WeChatSubscribers }

    /// <summary>A node of the case tree: children found or made by key, and the records it shows.</summary>
    public class TreeNode
    {
        private readonly List<KeyValuePair<string, TreeNode>> _children = new List<KeyValuePair<string, TreeNode>>();

        public TreeNode(string header, ResType icon) { Header = header; }
        public string Name { get; set; }
        public string Header { get; set; }
        public int Priority { get; set; }
        /// <summary>A virtual node is opened from its parent's table, not listed in the tree.</summary>
        public bool IsVirtual { get; private set; }
        public IViewService ViewService { get; set; }
        public TreeNodeDataContext DataContext { get; } = new TreeNodeDataContext();

        public void SetIcon(ResType icon) { }
        public TreeNode Find(string key, Func<TreeNode> create) => Find(key, create, false);
        public TreeNode FindVirtual(string key, Func<TreeNode> create) => Find(key, create, true);

        private TreeNode Find(string key, Func<TreeNode> create, bool isVirtual)
        {
            lock (_children)
            {
                var node = _children.FirstOrDefault(o => o.Key == key).Value;
                if (node == null)
                {
                    node = create();
                    node.IsVirtual = isVirtual;
                    _children.Add(new KeyValuePair<string, TreeNode>(key, node));
                }
                return node;
            }
        }

        /// <summary>Runs action on each child, and on their descendants when recursive.</summary>
        public void ForEach(Action<TreeNode> action, bool recursive = false)
        {
            TreeNode[] children;
            lock (_children) children = _children.Select(o => o.Value).ToArray();
            foreach (var child in children)
            {
                action(child);
                if (recursive) child.ForEach(action, true);
            }
        }
    }

    public class TreeNodeDataContext
    {
        private readonly List<object> _items = new List<object>();
        public bool IgnoreTotal { get; set; }
        public bool NotifyTotal { get; set; } = true;
        public void Add(object item) { lock (_items) _items.Add(item); }
        public void AddRange<T>(IEnumerable<T> items) { lock (_items) _items.AddRange(items.Cast<object>()); }
        public IEnumerable<T> Get<T>() { lock (_items) return _items.OfType<T>().ToArray(); }
    }

    /// <summary>Node templates by name; Get makes a node from the template, named by key.</summary>
    public class TreeNodeStore
    {
        private readonly Func<TreeNode> _create;
        private readonly Dictionary<string, TreeNodeStore> _children = new Dictionary<string, TreeNodeStore>();

        public TreeNodeStore(Func<TreeNode> create) { _create = create; }
        public TreeNodeStore(ModuleBase module, Func<TreeNode> create) : this(create) { }
        public TreeNodeStore(ModuleBase module, TreeNodeType type, TreeNodeType subType, Func<TreeNode> create) : this(create) { }

        public TreeNodeStore this[string name] { get => _children[name]; set => _children[name] = value; }

        public TreeNode Get(CasePackage package) => Get(package, "");

        public TreeNode Get(CasePackage package, string key)
        {
            var node = _create();
            node.Name = key;
            return node;
        }
    }

    public static class DataProcFactory
    {
        public delegate void ActionDelegate(List<IModel> models, Type type, TreeNodeInstance subComponent);

        /// <summary>Files the batch's records of type T that match under the node made from store for key.</summary>
        public static ActionDelegate Default<T>(CasePackage package, Func<T, bool> predicate, TreeNodeStore store, string key)
        {
            return (models, type, subComponent) =>
            {
                if (!typeof(T).IsAssignableFrom(type)) return;
                var items = models.OfType<T>().Where(predicate).ToArray();
                if (items.Any()) subComponent.FindTreeNode(package, store, key).DataContext.AddRange(items);
            };
        }
    }

    /// <summary>A module part owning a node; its children take each batch through their DataProcAction.</summary>
    public class TreeNodeInstance : IEnumerable<TreeNodeInstance>
    {
        private readonly List<TreeNodeInstance> _children = new List<TreeNodeInstance>();

        public TreeNodeInstance(TreeNode node) { Node = node; }
        public TreeNodeInstance(string header, ResType icon, IViewService view) : this(new TreeNode(header, icon) { ViewService = view }) { }
        public TreeNode Node { get; }
        public DataProcFactory.ActionDelegate DataProcAction { get; set; }

        public void Add(TreeNodeInstance child) => _children.Add(child);

        /// <summary>Puts the children's nodes under this node (as virtual nodes).</summary>
        public TreeNodeInstance Init(TreeNodeInstance parent = null)
        {
            foreach (var child in _children) Node.FindVirtual(child.Node.Header, () => child.Node);
            return this;
        }

        public void Process(List<IModel> models, Type type)
        {
            foreach (var child in _children) child.DataProcAction?.Invoke(models, type, this);
        }

        public TreeNode FindTreeNode(CasePackage package, TreeNodeStore store, string key) => Node.Find(key, () => store.Get(package, key));

        public IEnumerator<TreeNodeInstance> GetEnumerator() => _children.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}

namespace VALVAVEX.ModuleCommon.Services
{
    /// <summary>The roots of the case tree: one per package, node type and key.</summary>
    public class NodeService
    {
        private static readonly NodeService Instance = new NodeService();
        private readonly Dictionary<(CasePackage, TreeNodeType, string), TreeNode> _roots = new Dictionary<(CasePackage, TreeNodeType, string), TreeNode>();

        public static NodeService GetInstance() => Instance;

        public TreeNode Find(CasePackage package, TreeNodeType parentType, TreeNodeType type, string key, Func<TreeNode> create) => Find(package, type, key, create);

        public TreeNode Find(CasePackage package, TreeNodeType type, string key, Func<TreeNode> create)
        {
            lock (_roots)
            {
                if (!_roots.TryGetValue((package, type, key), out var root) && create != null)
                    _roots.Add((package, type, key), root = create());
                return root;
            }
        }
    }

    /// <summary>The main region: the node whose view is open.</summary>
    public class RegionService
    {
        private static readonly RegionService Instance = new RegionService();
        public static RegionService GetInstance() => Instance;
        public TreeNode Current { get; private set; }
        public void Open(TreeNode node) => Current = node;
    }
}

namespace VALVAVEX.ModuleCommon.Common
{
    /// <summary>A plug-in module: the host hands it each batch of parsed records of its category.</summary>
    public abstract class ModuleBase
    {
        protected ModuleBase(DescripCategories category) { Category = category; }
        public DescripCategories Category { get; }
        public TreeNodeStore Store { get; protected set; }
        protected NodeService NodeService => NodeService.GetInstance();
        public abstract void NotifyData(CasePackage package, DescripCategories categories, List<IModel> models, Type type);
    }
}
