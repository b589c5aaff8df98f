// Stands for the host program's SDK: the parsed-data models handed to the modules (only the members the plug-in module uses).
using System;
using System.Collections.Generic;
using PA.InfraLib.Files;
using PA.InfraLib.Interface;

namespace PA.InfraLib.Models.Locations
{
    public class Coordinate { public double? Latitude { get; set; } public double? Longitude { get; set; } }
}

namespace PA.InfraLib.ModelsV2.Base
{
    using PA.InfraLib.ModelsV2.Base.Content;
    using PA.InfraLib.ModelsV2.IM.WeChat;

    public class User { public string Account { get; set; } public string NickName { get; set; } public FileNode HeadPortraitNode { get; set; } }

    public class Message : IModel
    {
        public string SourceApp { get; set; }
        public UserAccount AppUserAccount { get; set; }
        public DeletedState Deleted { get; set; }
        public bool IsFromFTS { get; set; }
        public MessageContent Content { get; set; }
        public DateTime? CreateTime { get; set; }
        public bool IsRecall { get; set; }
        public string OwnerChatName { get; set; }
        public User Sender { get; set; }
        public string UIContent { get; set; }
        public string Way { get; set; }
    }

    public class BankCard : IModel
    {
        public string SourceApp { get; set; }
        public UserAccount AppUserAccount { get; set; }
        public DeletedState Deleted { get; set; }
        public bool IsFromFTS { get; set; }
        public string BankName { get; set; }
        public string CardNumber { get; set; }
        public string CardType { get; set; }
        public string PhoneNumber { get; set; }
    }

    public class Change : IModel
    {
        public string SourceApp { get; set; }
        public UserAccount AppUserAccount { get; set; }
        public DeletedState Deleted { get; set; }
        public bool IsFromFTS { get; set; }
        public decimal Money { get; set; }
        public string PhoneNumber { get; set; }
    }

    public class Favorites : IModel
    {
        public string SourceApp { get; set; }
        public UserAccount AppUserAccount { get; set; }
        public DeletedState Deleted { get; set; }
        public bool IsFromFTS { get; set; }
        public DateTime? CreateTime { get; set; }
        public string UIContents { get; set; }
        public string UINames { get; set; }
    }

    public class RedEnvelope { public DateTime? Expiration { get; set; } public string Remark { get; set; } public string Status { get; set; } public string Title { get; set; } }

    public class Coordinate
    {
        public Coordinate(double longitude, double latitude) { Longitude = longitude; Latitude = latitude; }
        public double Longitude { get; private set; }
        public double Latitude { get; private set; }

        /// <summary>WGS-84 to GCJ-02 (the offset grid maps in China use); the module asks for no other way.</summary>
        public void Converter(bool toGcj)
        {
            const double a = 6378245.0, ee = 0.00669342162296594323;
            double x = Longitude - 105.0, y = Latitude - 35.0;
            double dLat = -100.0 + 2.0 * x + 3.0 * y + 0.2 * y * y + 0.1 * x * y + 0.2 * Math.Sqrt(Math.Abs(x))
                + (20.0 * Math.Sin(6.0 * x * Math.PI) + 20.0 * Math.Sin(2.0 * x * Math.PI)) * 2.0 / 3.0
                + (20.0 * Math.Sin(y * Math.PI) + 40.0 * Math.Sin(y / 3.0 * Math.PI)) * 2.0 / 3.0
                + (160.0 * Math.Sin(y / 12.0 * Math.PI) + 320 * Math.Sin(y * Math.PI / 30.0)) * 2.0 / 3.0;
            double dLon = 300.0 + x + 2.0 * y + 0.1 * x * x + 0.1 * x * y + 0.1 * Math.Sqrt(Math.Abs(x))
                + (20.0 * Math.Sin(6.0 * x * Math.PI) + 20.0 * Math.Sin(2.0 * x * Math.PI)) * 2.0 / 3.0
                + (20.0 * Math.Sin(x * Math.PI) + 40.0 * Math.Sin(x / 3.0 * Math.PI)) * 2.0 / 3.0
                + (150.0 * Math.Sin(x / 12.0 * Math.PI) + 300.0 * Math.Sin(x / 30.0 * Math.PI)) * 2.0 / 3.0;
            double radLat = Latitude / 180.0 * Math.PI, magic = 1 - ee * Math.Sin(radLat) * Math.Sin(radLat), sqrtMagic = Math.Sqrt(magic);
            dLat = dLat * 180.0 / (a * (1 - ee) / (magic * sqrtMagic) * Math.PI);
            dLon = dLon * 180.0 / (a / sqrtMagic * Math.Cos(radLat) * Math.PI);
            Latitude += dLat;
            Longitude += dLon;
        }

        public override string ToString() => $"{Latitude:F6},{Longitude:F6}";
    }

    public class Location { public Coordinate Coordinate { get; set; } }

    public class Attachment { }
    public class CommonFile { }
    public class Link { }
}

namespace PA.InfraLib.ModelsV2.Base.MediaFile
{
    public class AudioFile { }
    public class ImageFile { }
    public class VideoFile { }
}

namespace PA.InfraLib.ModelsV2.Base.Content
{
    using PA.InfraLib.ModelsV2.IM.WeChat;

    public class MessageContent { }
    public class FileValue { public string FileName { get; set; } public FileNode FilePathNode { get; set; } public string MimeType { get; set; } public string UIFilePathNode { get; set; } }
    public class LinkValue { public string Description { get; set; } public string Title { get; set; } public FileNode FilePathNode { get; set; } public string UIFilePathNode { get; set; } }
    public class TransferValue { public string MoneyOfString { get; set; } public string Remark { get; set; } public string Title { get; set; } }
    public class AttachmentContent : MessageContent { public FileValue Value { get; set; } }
    public class AudioContent : MessageContent { public FileValue Value { get; set; } }
    public class ImageContent : MessageContent { public FileValue Value { get; set; } }
    public class VideoContent : MessageContent { public FileValue Value { get; set; } }
    public class VoiceContent : MessageContent { public FileValue Value { get; set; } }
    public class BusinessCardContent : MessageContent { public BusinessCard Value { get; set; } }
    public class LinkContent : MessageContent { public LinkValue Value { get; set; } }
    public class MixedContent : MessageContent { public AudioContent Audio { get; set; } }
    public class RedEnvelopeContent : MessageContent { public Base.RedEnvelope Value { get; set; } }
    public class TransferContent : MessageContent { public TransferValue Value { get; set; } }
    public class SplitBillContent : MessageContent { }
}

namespace PA.InfraLib.ModelsV2.IM
{
    using PA.InfraLib.ModelsV2.Base;
    using PA.InfraLib.ModelsV2.IM.WeChat;

    public enum ChatType { Friend, Group }

    public class Comment { public User From { get; set; } public User To { get; set; } }
    public class Liker { public User Sender { get; set; } }
    public class GroupMember { public Friend User { get; set; } }
    public class GroupMemberCollection : List<GroupMember> { public int DeletedCount { get; set; } }
    public class Group { public long ModelID { get; set; } }

    public class Dynamic : IModel
    {
        public string SourceApp { get; set; }
        public UserAccount AppUserAccount { get; set; }
        public DeletedState Deleted { get; set; }
        public bool IsFromFTS { get; set; }
        public List<Comment> Comments { get; set; } = new List<Comment>();
        public List<Liker> Likers { get; set; } = new List<Liker>();
        public DateTime? CreateTime { get; set; }
        public User Sender { get; set; }
        public string UIContents { get; set; }
    }

    public class FriendGroup : IModel
    {
        public string SourceApp { get; set; }
        public UserAccount AppUserAccount { get; set; }
        public DeletedState Deleted { get; set; }
        public bool IsFromFTS { get; set; }
        public long ModelID { get; set; }
        public string Name { get; set; }
        public List<Friend> Friends { get; set; } = new List<Friend>();
        public int FriendsCount { get; set; }
    }

    public class EmergencyContacts : FriendGroup { }

    public class LoginDevice : IModel
    {
        public string SourceApp { get; set; }
        public UserAccount AppUserAccount { get; set; }
        public DeletedState Deleted { get; set; }
        public bool IsFromFTS { get; set; }
        public string Id { get; set; }
        public DateTime? LastLoginTime { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }
    }
}

namespace PA.InfraLib.ModelsV2.IM.WeChat
{
    using PA.InfraLib.ModelsV2.Base;
    using PA.InfraLib.ModelsV2.IM;

    /// <summary>The first eight kinds and 企业用户 differ; the other names stand for one of the eight.</summary>
    public enum FriendType
    {
        Friend, MPSubscribe, MiniProgram, TempFriend, SystemFunction, BlackList, Unknown, Follow, 企业用户,
        个人微信 = Friend, OfficialAccount = MPSubscribe, PublicNumber = MPSubscribe, 公众号 = MPSubscribe,
        SearchHistory = TempFriend, 未知好友 = TempFriend, Blacklist = BlackList, Stranger = Unknown, Other = Unknown, 未知 = Unknown
    }

    [Flags] public enum FinderType { Oneself = 1, Friend = 2, Hot = 4, Attention = 8 }
    [Flags] public enum FinderSetting { Collect = 1, Like = 2 }

    public class UserAccount : User, IModel
    {
        public string SourceApp { get; set; }
        public long ModelID { get; set; }
        public string CustomAccount { get; set; }
        public FileNode CoverImage { get; set; }
        public string Email { get; set; }
        public string Gender { get; set; }
        public string PhoneNumber { get; set; }
        public string Region { get; set; }
        public string Signature { get; set; }
    }

    public class Friend : User, IModel
    {
        public string SourceApp { get; set; }
        public UserAccount AppUserAccount { get; set; }
        public DeletedState Deleted { get; set; }
        public bool IsFromFTS { get; set; }
        public long ModelID { get; set; }
        public FriendType Type { get; set; }
        public FileNode AttachedPictureNode { get; set; }
        public FileNode CoverImage { get; set; }
        public string CustomAccount { get; set; }
        public string Description { get; set; }
        public string Gender { get; set; }
        public string PhoneNumber { get; set; }
        public string Region { get; set; }
        public string RemarkName { get; set; }
        public string Signature { get; set; }
        public string Source { get; set; }
    }

    public class Group : IM.Group, IModel
    {
        public string SourceApp { get; set; }
        public UserAccount AppUserAccount { get; set; }
        public DeletedState Deleted { get; set; }
        public bool IsFromFTS { get; set; }
        public bool IsSave { get; set; }
        public string Account { get; set; }
        public string NickName { get; set; }
        public string RemarkName { get; set; }
        public string UIName { get; set; }
        public string Notice { get; set; }
        public FileNode HeadPortraitNode { get; set; }
        public GroupMember GroupOwner { get; set; }
        public GroupMemberCollection Members { get; set; } = new GroupMemberCollection();
    }

    public class FriendMessage : Message { public Friend Friend { get; set; } }
    public class GroupMessage : Message { public Group Group { get; set; } }

    public class FriendRequest : IModel
    {
        public string SourceApp { get; set; }
        public UserAccount AppUserAccount { get; set; }
        public string Content { get; set; }
        public Friend Friend { get; set; }
        public bool IsSystemRecommend { get; set; }
        public DateTime? LastUpdateTime { get; set; }
    }

    public class MiniProgram : IModel
    {
        public string SourceApp { get; set; }
        public UserAccount AppUserAccount { get; set; }
        public string Description { get; set; }
        public FileNode HeadPortraitNode { get; set; }
        public DateTime? LastUseTime { get; set; }
        public string Name { get; set; }
        public string ProgramID { get; set; }
        public string RegisteredCompany { get; set; }
    }

    public class SearchRecord : IModel
    {
        public string SourceApp { get; set; }
        public UserAccount AppUserAccount { get; set; }
        public DeletedState Deleted { get; set; }
        public bool IsFromFTS { get; set; }
        public DateTime? CreateTime { get; set; }
        public string Keyword { get; set; }
    }

    /// <summary>A moments record of its own kind: filed under 时刻, not among the WeChat.Dynamic posts.</summary>
    public class Story : IM.Dynamic { }

    public class Dynamic : IM.Dynamic { }

    public class Finder : Dynamic
    {
        public FinderType Type { get; set; }
        public FinderSetting Setting { get; set; }
        public int CommentCount { get; set; }
        public int FavCount { get; set; }
        public int ForwardCount { get; set; }
        public int LikesCount { get; set; }
        public int ReadCount { get; set; }
    }

    public class BusinessCard { public string Account { get; set; } public FileNode HeadPortraitNode { get; set; } public string Gender { get; set; } public string NickName { get; set; } public string Region { get; set; } public string Signature { get; set; } }
}

namespace PA.InfraLib.ModelsV2.IM.WeChat.CSharp
{
    using PA.InfraLib.ModelsV2.IM;

    /// <summary>A conversation summary for one friend or group.</summary>
    public class Chat
    {
        public Chat(WeChat.Friend friend) { ModelID = friend.ModelID; }
        public Chat(WeChat.Group group) { ModelID = group.ModelID; }
        public long ModelID { get; set; }
        public string UniqueModelID { get; set; }
        public string Account { get; set; }
        public string NickName { get; set; }
        public string RemarkName { get; set; }
        public FileNode HeadPortraitNode { get; set; }
        public ChatType Type { get; set; }
        public int MessageCount { get; set; }
        public int MessageDeletedCount { get; set; }
    }
}

namespace PA.InfraLib.ModelsV2.IM.WeChat.Cloud
{
    public class BillRecord : IModel
    {
        public string SourceApp { get; set; }
        public UserAccount AppUserAccount { get; set; }
        public DateTime? Timestamp { get; set; }
        public string BillID { get; set; }
        public string CurrenState { get; set; }
        public string Fee { get; set; }
        public FileNode IconNode { get; set; }
        public string OutTradeNo { get; set; }
        public string PayWayName { get; set; }
        public string Remark { get; set; }
        public string Title { get; set; }
        public string TransferID { get; set; }
    }

    public class MonthStatistic : IModel
    {
        public string SourceApp { get; set; }
        public UserAccount AppUserAccount { get; set; }
        public string Year { get; set; }
        public int Month { get; set; }
        public string UIMonth { get; set; }
        public string FeeUnit { get; set; }
        public string PayFee { get; set; }
        public string ReceiveFee { get; set; }
        public int UserrollCount { get; set; }
        public string UIUserrollCount { get; set; }
    }
}

namespace PA.InfraLib.ModelsV2.Note
{
    public class Note : IModel
    {
        public string SourceApp { get; set; }
        public string Title { get; set; }
        public string Content { get; set; }
        public string HtmlContent { get; set; }
        public DateTime? CreateTime { get; set; }
    }
}

namespace PA.InfraLib.Pub.ModelsV2.IM.WeChat.EnterpriseWeChat
{
    using PA.InfraLib.ModelsV2.Base;
    using PA.InfraLib.ModelsV2.IM.WeChat;

    public class TodoTask : IModel
    {
        public string SourceApp { get; set; }
        public UserAccount AppUserAccount { get; set; }
        public string Content { get; set; }
        public DateTime? ReminderTime { get; set; }
        public User Sender { get; set; }
    }

    public class Reminder : IModel
    {
        public string SourceApp { get; set; }
        public UserAccount AppUserAccount { get; set; }
        public string ReminderId { get; set; }
        public string Title { get; set; }
        public string Subject { get; set; }
        public string MeetingRoom { get; set; }
        public string Remark { get; set; }
        public User Sender { get; set; }
        public DateTime? CreateTime { get; set; }
        public DateTime? StartTime { get; set; }
        public DateTime? EndTime { get; set; }
        public ReminderAttachment Attachment { get; set; }
    }

    public class ReminderAttachment { public FileNode FilePathNode { get; set; } }
}
