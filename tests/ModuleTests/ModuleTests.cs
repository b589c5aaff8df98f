/*
 * Tests that hand batches of models to module instances and then read back the node tree those
 * modules build for a case package. Send stands in for the host by calling NotifyData once per
 * record type. Root looks up a top node through NodeService, Node walks down by header, and
 * Headers lists the visible children. Most tests send the accounts in an earlier Send call than
 * the records that point at them. The tree, and the current node set by a double click, are read
 * back through the GetInstance singletons of NodeService and RegionService.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PA.InfraLib.Data;
using PA.InfraLib.Files;
using PA.InfraLib.Interface;
using PA.InfraLib.ModelsV2.Base;
using PA.InfraLib.ModelsV2.Base.Content;
using PA.InfraLib.ModelsV2.IM;
using PA.InfraLib.ModelsV2.IM.WeChat;
using PA.InfraLib.ModelsV2.IM.WeChat.CSharp;
using PA.InfraLib.ModelsV2.IM.WeChat.Cloud;
using PA.InfraLib.ModelsV2.Note;
using PA.InfraLib.Pub.ModelsV2.IM.WeChat.EnterpriseWeChat;
using VALVAVEX.ModuleCommon.Common;
using VALVAVEX.ModuleCommon.Models;
using VALVAVEX.ModuleCommon.Services;
using VALVAVEX.ModuleCommon.ViewServices;
using VALVAVEX.Modules.WeChatComponent;
using VALVAVEX.Modules.WeChatComponent.EnterpriseWeChat;
using Xunit;
using Dynamic = PA.InfraLib.ModelsV2.IM.WeChat.Dynamic;
using Group = PA.InfraLib.ModelsV2.IM.WeChat.Group;

public class ModuleTests
{
    /// <summary>
    /// Source app keys: records carry one in SourceApp, and Root uses the same value as the key of
    /// the top node for that app.
    /// </summary>
    const string App = "com.tencent.mm", Work = "com.tencent.wework", Beta = "wx.beta";
    /// <summary>
    /// xUnit builds a new instance of the class for each test, so every test starts with its own
    /// package object and its own _me account.
    /// </summary>
    readonly CasePackage _package = new CasePackage { Entity = { PackageId = "p1" } };
    /// <summary>
    /// Account headers are built as NickName(Account), so this account shows as "Me(wxid_me)". An
    /// account with no nickname, such as wxid_b, shows as its bare account.
    /// </summary>
    readonly UserAccount _me = new UserAccount { SourceApp = App, Account = "wxid_me", NickName = "Me", ModelID = 1 };

    // The host's part: one batch per record type.
    static void Send(ModuleBase module, CasePackage package, params IModel[] models)
    {
        // GroupBy keeps the types in the order they first appear and keeps items in send order, so
        // each runtime type makes one NotifyData call. For example, the three Friend objects in
        // the second call of the first test arrive as a single batch keyed by typeof(Friend).
        foreach (var batch in models.GroupBy(o => o.GetType()))
            module.NotifyData(package, module.Category, batch.ToList(), batch.Key);
    }

    // Follows headers down the tree; "~" marks a virtual node.
    static TreeNode Node(TreeNode node, params string[] headers)
    {
        foreach (var header in headers)
        {
            // The ?? keeps the first match once one is found, so a repeated header resolves to its
            // earliest node. A virtual node matches only when the header carries a "~" prefix, as
            // in "~f10" for the chat node of friend f10.
            TreeNode found = null;
            node.ForEach(o => found = found ?? ((o.IsVirtual ? "~" : "") + o.Header == header ? o : null));
            // Throwing an xunit exception makes the test fail with the header that was missing,
            // rather than with a null reference further on.
            node = found ?? throw new Xunit.Sdk.XunitException("No node " + header);
        }
        return node;
    }

    static List<string> Headers(TreeNode node)
    {
        var headers = new List<string>();
        // Virtual nodes are left out, so the per-chat and per-group nodes never show up in header
        // lists.
        node.ForEach(o => { if (!o.IsVirtual) headers.Add(o.Header); });
        return headers;
    }

    static TreeNode Root(CasePackage package, TreeNodeType type, string key) => NodeService.GetInstance().Find(package, type, key, null);
    TreeNode Account(string header = "Me(wxid_me)") => Node(Root(_package, TreeNodeType.AppNode, App), header);
    /// <summary>
    /// The nickname is "f" plus the id, so NewFriend(10) yields chat node "~f10".
    /// </summary>
    Friend NewFriend(long id, FriendType type = FriendType.Friend) => new Friend { SourceApp = App, AppUserAccount = _me, ModelID = id, NickName = "f" + id, Type = type };
    /// <summary>
    /// The friend is both chat partner and sender. The deleted and fts flags pick which account
    /// tree the message lands in.
    /// </summary>
    FriendMessage Say(Friend friend, DeletedState deleted = DeletedState.Normal, bool fts = false, MessageContent content = null) =>
        new FriendMessage { SourceApp = App, AppUserAccount = _me, Friend = friend, Sender = friend, Deleted = deleted, IsFromFTS = fts, Content = content };

    [Fact]
    public void WeChatTreeFilesEachAppsAccountsAndRecords()
    {
        var module = new WeChatModule();
        var friend = NewFriend(10);
        var other = new UserAccount { SourceApp = Beta, Account = "wxid_b", ModelID = 2 };
        var otherFriend = new Friend { SourceApp = Beta, AppUserAccount = other, ModelID = 11 };
        // The last account has no SourceApp. The header assertions show that it adds no node under
        // either app root.
        Send(module, _package, _me, other, new UserAccount { Account = "no app" });
        // The Friend with ModelID 12 has no SourceApp, and one Favorites record has an empty
        // account. The Single checks further down show that neither is filed under Me.
        Send(module, _package, friend, otherFriend, new Friend { AppUserAccount = _me, ModelID = 12 }, new LoginDevice { SourceApp = App, AppUserAccount = _me }, Say(friend),
            new Favorites { SourceApp = App, AppUserAccount = _me }, new Favorites { SourceApp = App, AppUserAccount = new UserAccount() },
            new SearchRecord { SourceApp = App, AppUserAccount = _me }, new BillRecord { SourceApp = App, AppUserAccount = _me }, new BillRecord { SourceApp = Beta, AppUserAccount = other });

        // Each account gets two nodes: its plain header and the same header with the "(恢复数据)"
        // suffix.
        Assert.Equal(new[] { "Me(wxid_me)", "Me(wxid_me)(恢复数据)" }, Headers(Root(_package, TreeNodeType.AppNode, App)));
        Assert.Equal(new[] { "wxid_b", "wxid_b(恢复数据)" }, Headers(Root(_package, TreeNodeType.AppNode, Beta)));
        Assert.Same(otherFriend, Node(Root(_package, TreeNodeType.AppNode, Beta), "wxid_b", "通讯录", "好友").DataContext.Get<Friend>().Single());
        // Bill records also file the account under a separate CloudBillNode root, with the header
        // being the account alone and not NickName(Account).
        Assert.Equal(new[] { "wxid_me" }, Headers(Root(_package, TreeNodeType.CloudBillNode, App)));
        Assert.Equal(new[] { "wxid_b" }, Headers(Root(_package, TreeNodeType.CloudBillNode, Beta)));
        var account = Account();
        Assert.Same(_me, Node(account, "账号信息").DataContext.Get<UserAccount>().Single());
        Assert.Same(friend, Node(account, "通讯录", "好友").DataContext.Get<Friend>().Single());
        Assert.Single(Node(account, "登录设备").DataContext.Get<LoginDevice>());
        Assert.Single(Node(account, "收藏记录").DataContext.Get<Favorites>());
        Assert.Single(Node(account, "搜索记录").DataContext.Get<SearchRecord>());
        Assert.Single(Node(account, "聊天记录", "好友聊天", "~f10").DataContext.Get<FriendMessage>());
    }

    [Fact]
    public void RecoveredTreeHoldsOnlyRecoveredRecords()
    {
        var module = new WeChatModule();
        var friend = NewFriend(10);
        Send(module, _package, _me);
        // mine is an FTS dynamic sent by _me. othersLiked belongs to an empty account and is only
        // liked by _me, and the Single checks show it is filed under neither tree.
        var mine = new Dynamic { SourceApp = App, AppUserAccount = _me, Sender = _me, IsFromFTS = true };
        var othersLiked = new Dynamic { SourceApp = App, AppUserAccount = new UserAccount(), IsFromFTS = true, Likers = { new Liker { Sender = _me } } };
        Send(module, _package, friend, Say(friend), Say(friend, fts: true), Say(friend, DeletedState.Restore), mine, othersLiked);

        // The main chat node holds all three friend messages, FTS and restored ones included. The
        // recovered node holds only two of them, the FTS one and the DeletedState.Restore one.
        Assert.Equal(3, Node(Account(), "聊天记录", "好友聊天", "~f10").DataContext.Get<FriendMessage>().Count());
        var recovered = Account("Me(wxid_me)(恢复数据)");
        Assert.Equal(2, Node(recovered, "聊天记录", "好友聊天", "~f10").DataContext.Get<FriendMessage>().Count());
        // The recovered tree has no contacts branch.
        Assert.DoesNotContain("通讯录", Headers(recovered));
        Assert.Same(mine, Node(recovered, "动态", "与我相关").DataContext.Get<Dynamic>().Single());
        Assert.Same(mine, Node(Account(), "动态", "与我相关").DataContext.Get<Dynamic>().Single());
    }

    [Fact]
    public void EnterpriseTree()
    {
        var module = new EnterpriseWeChatModule();
        var boss = new UserAccount { SourceApp = Work, Account = "zhang", ModelID = 2 };
        var colleague = new Friend { SourceApp = Work, AppUserAccount = boss, ModelID = 30, NickName = "Li", Type = FriendType.个人微信 };
        Send(module, _package, boss);
        Send(module, _package, colleague, new LoginDevice { SourceApp = Work, AppUserAccount = boss },
            new FriendMessage { SourceApp = Work, AppUserAccount = boss, Friend = colleague },
            new TodoTask { SourceApp = Work, AppUserAccount = boss }, new Reminder { SourceApp = Work, AppUserAccount = boss });

        // Enterprise accounts hang under a FileSource root keyed by the app, and the header is
        // just the account, "zhang".
        var account = Node(Root(_package, TreeNodeType.FileSource, Work), "zhang");
        Assert.Same(colleague, Node(account, "通讯录", "好友").DataContext.Get<Friend>().Single());
        Assert.Single(Node(account, "登录设备").DataContext.Get<LoginDevice>());
        // The chat node is named after the friend's nickname, even though this message has no
        // Sender.
        Assert.Single(Node(account, "聊天记录", "好友聊天", "~Li").DataContext.Get<FriendMessage>());
        Assert.Single(Node(account, "待办事项").DataContext.Get<TodoTask>());
        Assert.Single(Node(account, "日程信息").DataContext.Get<Reminder>());
    }

    [Fact]
    public void SubscriptionNotesOneNodePerSourceApp()
    {
        var module = new CloudWeChatSubscription();
        // A note without SourceApp is filed under "本地". The second Send adds a note to the
        // existing App node, which gives it a count of two.
        Send(module, _package, new Note { SourceApp = App }, new Note(), new Note { SourceApp = "other" });
        Send(module, _package, new Note { SourceApp = App });

        var root = Root(_package, TreeNodeType.WeChatSubscribers, "微信订阅号");
        // The headers follow the order in which the notes were sent: App, then the note with no
        // app, then "other".
        Assert.Equal(new[] { App, "本地", "other" }, Headers(root));
        Assert.Equal(2, Node(root, App).DataContext.Get<Note>().Count());
    }

    [Fact]
    public void BillsByTimeAndMonthBillsByYear()
    {
        var module = new WeChatModule();
        BillRecord Bill(int day) => new BillRecord { SourceApp = App, AppUserAccount = _me, Timestamp = new DateTime(2023, 5, day) };
        MonthStatistic Month(string year, string month) => new MonthStatistic { SourceApp = App, AppUserAccount = _me, Year = year, UIMonth = month };
        // The bills are sent as days 9, 1, 5 and must come back sorted by Timestamp as 1, 5, 9.
        var bills = new[] { Bill(9), Bill(1), Bill(5) };
        Send(module, _package, bills[0], bills[1], bills[2], Month("2023", "05"), Month("2022", "12"), Month("2023", "03"), Month(null, "01"));

        var user = Node(Root(_package, TreeNodeType.CloudBillNode, App), "wxid_me");
        Assert.Equal(new[] { bills[1], bills[2], bills[0] }, Node(user, "账单").DataContext.Get<BillRecord>());
        var months = Node(user, "月账单");
        // Month records are grouped by Year with the newer year first. A null Year goes to "未知年份",
        // which comes last.
        Assert.Equal(new[] { "2023", "2022", "未知年份" }, Headers(months));
        // Within 2023, month "05" was sent before "03" but is listed after it, so months are
        // ascending.
        Assert.Equal(new[] { "03", "05" }, Node(months, "2023").DataContext.Get<MonthStatistic>().Select(o => o.UIMonth));
    }

    [Fact]
    public void ViewsFitTheRecordsOfTheirNodesAndOpenDetails()
    {
        var module = new WeChatModule();
        var friend = NewFriend(10);
        var group = new Group { SourceApp = App, AppUserAccount = _me, ModelID = 20, UIName = "Team", IsSave = true, Members = { new GroupMember { User = friend } } };
        Send(module, _package, _me);
        Send(module, _package, friend, group, Say(friend), new GroupMessage { SourceApp = App, AppUserAccount = _me, Group = group, Sender = friend },
            new FriendGroup { SourceApp = App, AppUserAccount = _me, Name = "tag", Friends = { friend } }, new LoginDevice { SourceApp = App, AppUserAccount = _me },
            new SearchRecord { SourceApp = App, AppUserAccount = _me }, new Story { SourceApp = App, AppUserAccount = _me, Sender = friend },
            Say(friend, content: new LinkContent { Value = new LinkValue() }), Say(friend, content: new BusinessCardContent { Value = new BusinessCard() }));

        var checkedNodes = 0;
        // The second ForEach argument is true here and the test relies on it to reach nested
        // nodes; at least 13 must be checked.
        Account().ForEach(node =>
        {
            // The direct cast means a view service of any other type would throw an
            // InvalidCastException, while a null one is skipped through ?.
            var columns = ((TableViewService)node.ViewService)?.Columns;
            var items = node.DataContext.Get<object>().ToList();
            if (columns == null || items.Count == 0) return;
            checkedNodes++;
            // No two columns of a view may bind the same path.
            Assert.Equal(columns.Count, columns.Select(o => o.Path).Distinct().Count());
            foreach (var item in items)
                foreach (var column in columns)
                    Assert.True(Readable(item, column.Path, column is TableImageColumn ? typeof(FileNode) : null), $"{node.Header}: {column.Path} on {item.GetType().Name}");
        }, true);
        Assert.True(checkedNodes >= 13);
        Assert.Single(Node(Account(), "时刻").DataContext.Get<Story>());

        var chats = Node(Account(), "聊天记录", "好友聊天");
        ((TableViewService)chats.ViewService).DoubleClickCommand.Execute((CommandType.DoubleClick, chats, chats.DataContext.Get<Chat>().Single()));
        Assert.Same(Node(chats, "~f10"), RegionService.GetInstance().Current);
        var groups = Node(Account(), "通讯录", "群组");
        ((TableViewService)groups.ViewService).DoubleClickCommand.Execute((CommandType.DoubleClick, groups, group));
        Assert.Same(Node(groups, "~Team"), RegionService.GetInstance().Current);
    }

    // An image column's path must end at a file.
    static bool Readable(object item, string path, Type last = null)
    {
        // Walks a dotted path by reflection, one property per segment. A missing property fails
        // the check at once.
        System.Reflection.PropertyInfo property = null;
        foreach (var name in path.Split('.'))
        {
            // A null value partway down ends the walk as readable, so the final type check is
            // skipped in that case.
            if (item == null) return true;
            property = item.GetType().GetProperty(name);
            if (property == null) return false;
            item = property.GetValue(item);
        }
        // The declared type of the last property is compared, not the runtime value, so a null
        // file value still passes.
        return last == null || property.PropertyType == last;
    }

    [Fact]
    public void AccountInstanceIsFoundOncePerAccount()
    {
        var module = new WeChatModule();
        var friend = NewFriend(10);
        Send(module, _package, _me);
        // The same _me instance is sent again together with wxid_two. The Single check shows the
        // repeated instance is not listed twice.
        Send(module, _package, _me, new UserAccount { SourceApp = App, Account = "wxid_two" });
        Send(module, _package, friend, Say(friend));

        Assert.Single(Node(Account(), "账号信息").DataContext.Get<UserAccount>());
        Assert.Single(Node(Account(), "聊天记录", "好友聊天", "~f10").DataContext.Get<FriendMessage>());
        // wxid_two has no nickname, so its headers are the bare account, added after Me's pair.
        Assert.Equal(new[] { "Me(wxid_me)", "Me(wxid_me)(恢复数据)", "wxid_two", "wxid_two(恢复数据)" }, Headers(Root(_package, TreeNodeType.AppNode, App)));
    }

    [Fact]
    public void NodesPerSourceAppAndPackage()
    {
        var module = new WeChatModule();
        var other = new CasePackage { Entity = { PackageId = "p2" } };
        Send(module, _package, new UserAccount { Account = "no app" }, _me);
        // A second package builds its own tree under the same app key, and it holds only wxid_p2.
        Send(module, other, new UserAccount { SourceApp = App, Account = "wxid_p2" });

        Assert.Contains("Me(wxid_me)", Headers(Root(_package, TreeNodeType.AppNode, App)));
        Assert.Equal(new[] { "wxid_p2", "wxid_p2(恢复数据)" }, Headers(Root(other, TreeNodeType.AppNode, App)));
    }

    [Fact]
    public void FriendTypesGetTheirHeaders()
    {
        var module = new WeChatModule();
        Send(module, _package, _me);
        // Seven friend types with ids 0 to 6 are sent, starting with Blacklist. They produce seven
        // headers in a fixed order that differs from the send order.
        Send(module, _package, new[] { FriendType.Blacklist, FriendType.Stranger, FriendType.SystemFunction, FriendType.SearchHistory,
            FriendType.OfficialAccount, FriendType.MiniProgram, FriendType.Friend }.Select((type, i) => (IModel)NewFriend(i, type)).ToArray());

        Assert.Equal(new[] { "好友", "小程序", "公众号", "陌生人", "同群非好友", "系统功能", "黑名单" }, Headers(Node(Account(), "通讯录")));
    }

    [Fact]
    public void ChatCountsMessagesAndDeletedMessagesAcrossBatches()
    {
        var module = new WeChatModule();
        var friend = NewFriend(10);
        // Separate instances that share a ModelID resolve to one chat, and the same holds for the
        // groups.
        var sameFriend = NewFriend(10);
        var group = new Group { SourceApp = App, AppUserAccount = _me, ModelID = 20 };
        var sameGroup = new Group { SourceApp = App, AppUserAccount = _me, ModelID = 20 };
        GroupMessage Post(Group g, DeletedState deleted = DeletedState.Normal) => new GroupMessage { SourceApp = App, AppUserAccount = _me, Group = g, Deleted = deleted };
        Send(module, _package, _me);
        // The friend chat gets three messages here, one of them deleted, and one more deleted
        // message in the next batch, which gives (4, 2). The group chat gets 2 + 1 messages with
        // one deleted, which gives (3, 1).
        Send(module, _package, Say(friend), Say(sameFriend, DeletedState.Deleted), Say(friend), Post(group), Post(sameGroup, DeletedState.Deleted));
        Send(module, _package, Say(sameFriend, DeletedState.Deleted), Post(group));

        var chat = Node(Account(), "聊天记录", "好友聊天").DataContext.Get<Chat>().Single();
        Assert.Equal((4, 2), (chat.MessageCount, chat.MessageDeletedCount));
        var groupChat = Node(Account(), "聊天记录", "群组聊天").DataContext.Get<Chat>().Single();
        Assert.Equal((3, 1), (groupChat.MessageCount, groupChat.MessageDeletedCount));
        Assert.Equal((ChatType.Friend, ChatType.Group), (chat.Type, groupChat.Type));
        // The Chat rows held by the shared package's storage follow the order friend chat, then
        // group chat.
        Assert.Equal(new object[] { chat, groupChat }, _package.ToSharedPackage().GetStorageProvider().GetTableProvider(typeof(Chat)).Rows);
    }
}
