// Does the host's part for the plug-in module: hands it one package and a few records of each kind, then prints the trees it built.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using PA.InfraLib.Data;
using PA.InfraLib.Files;
using PA.InfraLib.Interface;
using PA.InfraLib.ModelsV2.Base;
using PA.InfraLib.ModelsV2.Base.Content;
using PA.InfraLib.ModelsV2.IM;
using PA.InfraLib.ModelsV2.IM.WeChat;
using PA.InfraLib.ModelsV2.IM.WeChat.Cloud;
using PA.InfraLib.ModelsV2.Note;
using PA.InfraLib.Pub.ModelsV2.IM.WeChat.EnterpriseWeChat;
using VALVAVEX.ModuleCommon.Common;
using VALVAVEX.ModuleCommon.Models;
using VALVAVEX.ModuleCommon.Services;
using VALVAVEX.Modules.WeChatComponent;
using VALVAVEX.Modules.WeChatComponent.EnterpriseWeChat;
using Group = PA.InfraLib.ModelsV2.IM.WeChat.Group;
using Dynamic = PA.InfraLib.ModelsV2.IM.WeChat.Dynamic;

/// <summary>
/// Feeds all three modules the same CasePackage, so the four lookups at the end of Main search for
/// their roots under one package.
/// </summary>
static class Program
{
    /// <summary>
    /// These package names go in as SourceApp on the records and come back as keys in the root
    /// lookups at the end of Main.
    /// </summary>
    const string App = "com.tencent.mm", Work = "com.tencent.wework";

    static void Main()
    {
        // UTF-8 without a byte-order mark, so the Chinese headers reach the console intact and no
        // BOM is written ahead of the first line.
        Console.OutputEncoding = new UTF8Encoding(false);
        // The nested initializer sets PackageId on the Entity the package already holds rather
        // than assigning a new one; this single instance goes to every Send and every lookup
        // below.
        var package = new CasePackage { Entity = { PackageId = "p1" } };

        var me = new UserAccount { SourceApp = App, Account = "wxid_me", NickName = "Me", ModelID = 1 };
        var friend = new Friend { SourceApp = App, AppUserAccount = me, Account = "wxid_ann", NickName = "Ann", ModelID = 10, Type = FriendType.Friend };
        var paper = new Friend { SourceApp = App, AppUserAccount = me, Account = "gh_news", NickName = "News", ModelID = 11, Type = FriendType.OfficialAccount };
        // The collection initializer adds to the existing Members list, so Ann is both a contact
        // and the only member of Team.
        var group = new Group { SourceApp = App, AppUserAccount = me, ModelID = 20, NickName = "Team", UIName = "Team", IsSave = true, Members = { new GroupMember { User = friend } } };
        var weChat = new WeChatModule();
        // The account goes in a call of its own, ahead of every record whose AppUserAccount points
        // at it.
        Send(weChat, package, me);
        // Send splits these by runtime type, so both Friend objects travel as one batch, as do the
        // four FriendMessages: one plain, one deleted, one with IsFromFTS set, and one to the
        // official account. Bills and month statistics are listed newest first.
        Send(weChat, package, friend, paper, group,
            new LoginDevice { SourceApp = App, AppUserAccount = me, Name = "iPad" },
            new BankCard { SourceApp = App, AppUserAccount = me, BankName = "Bank", CardNumber = "6222" },
            new FriendMessage { SourceApp = App, AppUserAccount = me, Friend = friend, UIContent = "hi" },
            new FriendMessage { SourceApp = App, AppUserAccount = me, Friend = friend, UIContent = "gone", Deleted = DeletedState.Deleted },
            new FriendMessage { SourceApp = App, AppUserAccount = me, Friend = friend, UIContent = "back", IsFromFTS = true },
            new FriendMessage { SourceApp = App, AppUserAccount = me, Friend = paper, UIContent = "news" },
            new GroupMessage { SourceApp = App, AppUserAccount = me, Group = group, Content = new ImageContent { Value = new FileValue { FileName = "a.jpg" } } },
            new GroupMessage { SourceApp = App, AppUserAccount = me, Group = group, Content = new TransferContent { Value = new TransferValue { MoneyOfString = "9.00" } } },
            new Dynamic { SourceApp = App, AppUserAccount = me, Sender = me, UIContents = "my post" },
            new Favorites { SourceApp = App, AppUserAccount = me, UIContents = "saved" },
            new BillRecord { SourceApp = App, AppUserAccount = me, Title = "coffee", Timestamp = new DateTime(2023, 5, 2) },
            new BillRecord { SourceApp = App, AppUserAccount = me, Title = "lunch", Timestamp = new DateTime(2023, 5, 1) },
            new MonthStatistic { SourceApp = App, AppUserAccount = me, Year = "2023", Month = 5, UIMonth = "05" },
            new MonthStatistic { SourceApp = App, AppUserAccount = me, Year = "2022", Month = 12, UIMonth = "12" });

        var boss = new UserAccount { SourceApp = Work, Account = "zhang", NickName = "Zhang", ModelID = 2 };
        var colleague = new Friend { SourceApp = Work, AppUserAccount = boss, Account = "li", NickName = "Li", ModelID = 30, Type = FriendType.企业用户 };
        var enterprise = new EnterpriseWeChatModule();
        Send(enterprise, package, boss);
        Send(enterprise, package, colleague,
            new LoginDevice { SourceApp = Work, AppUserAccount = boss, Name = "PC" },
            new FriendMessage { SourceApp = Work, AppUserAccount = boss, Friend = colleague, UIContent = "meeting?" },
            new TodoTask { SourceApp = Work, AppUserAccount = boss, Content = "report" },
            new Reminder { SourceApp = Work, AppUserAccount = boss, Title = "weekly" });

        var subscription = new CloudWeChatSubscription();
        Send(subscription, package,
            new Note { SourceApp = App, Title = "Morning news" }, new Note { SourceApp = App, Title = "Evening news" }, new Note { Title = "Local" });

        // Each Find is given null where a node factory goes, so these lookups supply nothing for
        // making a missing root.
        var nodes = NodeService.GetInstance();
        Print("WeChat (accounts and recovered data)", nodes.Find(package, TreeNodeType.SourceNode, TreeNodeType.AppNode, App, null));
        Print("Bills", nodes.Find(package, TreeNodeType.SourceNode, TreeNodeType.CloudBillNode, App, null));
        Print("Enterprise WeChat", nodes.Find(package, TreeNodeType.MainFunction, TreeNodeType.FileSource, Work, null));
        Print("Subscriptions", nodes.Find(package, TreeNodeType.WeChatSubscribers, "微信订阅号", null));
    }

    /// <summary>Hands the records over as the host does: one batch per record type.</summary>
    static void Send(ModuleBase module, CasePackage package, params IModel[] models)
    {
        // GroupBy keys on the runtime type, so a FriendMessage and a GroupMessage never share a
        // batch even though both are Messages. Batches keep the order in which each type first
        // appears. A null record throws in the key selector, and an empty list sends nothing.
        foreach (var batch in models.GroupBy(o => o.GetType()))
            module.NotifyData(package, module.Category, batch.ToList(), batch.Key);
    }

    /// <summary>Header and record count of each node; ~ marks a node opened from its parent's table; empty leaves are left out.</summary>
    static void Print(string title, TreeNode root)
    {
        Console.WriteLine($"== {title}");
        Print(root, "");
    }

    static void Print(TreeNode node, string indent)
    {
        // Count covers records of every type filed on the node; for example, a virtual node at the
        // third level holding two records prints as "    ~Name (2)".
        Console.WriteLine($"{indent}{(node.IsVirtual ? "~" : "")}{node.Header} ({node.DataContext.Get<object>().Count()})");
        // The root is always printed. Below it, a child is printed only if it has children or
        // holds a record, so a branch with no records of its own still shows when it leads to
        // filled nodes.
        node.ForEach(child =>
        {
            var hasChildren = false;
            // The flag turns true as soon as one child exists, and a node without children never
            // runs the action.
            child.ForEach(o => hasChildren = true);
            if (hasChildren || child.DataContext.Get<object>().Any()) Print(child, indent + "  ");
        });
    }
}
