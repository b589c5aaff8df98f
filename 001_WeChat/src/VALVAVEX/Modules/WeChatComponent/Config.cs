/*
 * Builds the static layout of the navigation tree for the WeChat and enterprise WeChat modules,
 * and gives lookup helpers that turn a layout entry into a live node. Each GetStore call returns a
 * new TreeNodeStore tree whose entries are keyed by string through the indexer, and each entry
 * holds a factory lambda, so a TreeNode with its header, icon and ViewService is built only when
 * that lambda runs. Callers pick a layout by passing the module, walk it by key
 * (store["Account"]["Child"]) and hand the sub-store to FindNode, which asks it for the node under
 * a per-package key and can replace the default header.
 */
using PA.InfraLib.Data;
using VALVAVEX.Modules.WeChatComponent.EnterpriseWeChat;
using VALVAVEX.ModuleCommon.Common;
using VALVAVEX.ModuleCommon.Models;
using VALVAVEX.Resources;

namespace VALVAVEX.Modules.WeChatComponent
{
    static class Config
    {
        /// <summary>
        /// Layout for the personal WeChat module. The root store is bound to the module and to the
        /// MainFunction and FileSource node types. Every category below, from Card to Resources,
        /// sits inside the Account store's initializer rather than beside it, so the whole layout
        /// hangs under the Account entry. Entries whose TreeNode sets no ViewService, such as Card,
        /// Contact, Chat and Trade, only group their children, while leaves carry the view config
        /// that presents their data.
        /// </summary>
        public static TreeNodeStore GetStore(WeChatModule module)
        {
            // Headers are display text and repeat freely (Child reuses its parent's header, and
            // ChannelRecord shares DynamicRecord's); lookups go by the string keys, which are
            // distinct among siblings here.
            var store = new TreeNodeStore(module, TreeNodeType.MainFunction,TreeNodeType.FileSource, () => new TreeNode("微信", ResType.CompanyWeChat))
            {
                ["Account"] = new TreeNodeStore(()=>new TreeNode("账号信息",ResType.UserAccount))
                {
                    ["Child"]=new TreeNodeStore(()=>new TreeNode("账号信息",ResType.UserAccount)
                    {
                        ViewService = WeChatViewConfig.AccountViewConfig
                    }),
                ["Card"] = new TreeNodeStore(()=>new TreeNode("手机钱包",ResType.MobilePhone))
                {
                    ["BankCard"] = new TreeNodeStore(()=>new TreeNode("银行卡",ResType.CreditCard)
                    {
                        ViewService = WeChatViewConfig.BankCardViewConfig
                    }),
                    ["Change"] = new TreeNodeStore(()=>new TreeNode("零钱",ResType.Change)
                    {
                        ViewService = WeChatViewConfig.ChangeViewConfig
                    }),
                },
                ["LoginDevice"] = new TreeNodeStore(() => new TreeNode("登录设备", ResType.PhoneDevice)
                {
                    ViewService = WeChatViewConfig.LoginDeviceViewConfig
                }),
                ["Contact"] = new TreeNodeStore(()=>new TreeNode("通讯录",ResType.Contact))
                {
                    ["Friend"] = new TreeNodeStore(()=>new TreeNode("好友",ResType.AF_Friend)
                    {
                        ViewService = WeChatViewConfig.FriendViewConfig
                    }),
                    ["FriendRequest"] = new TreeNodeStore(()=>new TreeNode("新的朋友",ResType.AF_Friend)
                    {
                        ViewService = WeChatViewConfig.FriendQuestViewConfig
                    }),
                    ["EmergencyContacts"] = new TreeNodeStore(()=>new TreeNode("紧急联系人",ResType.AF_Group)
                    {
                        ViewService = WeChatViewConfig.WeFriendGroupViewConfig
                    })
                    {
                        // A second initializer after the constructor call adds children to that
                        // store; EmergencyContacts and its member level reuse the friend-group and
                        // group-member views rather than views of their own.
                        ["EmergencyContactsMember"]=new TreeNodeStore(()=>new TreeNode("紧急联系人",ResType.UserAccount)
                        {
                            ViewService = WeChatViewConfig.GroupMemberViewConfig
                        })
                    },
                    ["Group"] = new TreeNodeStore(()=>new TreeNode("群组",ResType.AF_Group)
                    {
                        ViewService = WeChatViewConfig.WeGroupViewConfig
                    })
                    {
                        // Member level under a group, keyed GroupMember; the same
                        // GroupMemberViewConfig also serves the emergency-contact members above.
                        ["GroupMember"]=new TreeNodeStore(()=>new TreeNode("群组好友",ResType.UserAccount)
                        {
                            ViewService = WeChatViewConfig.GroupMemberViewConfig
                        })
                    },
                    ["FriendGroup"] = new TreeNodeStore(()=>new TreeNode("标签分组",ResType.AF_Group)
                    {
                        ViewService = WeChatViewConfig.WeFriendGroupViewConfig
                    })
                    {
                        // Members of a tag group are shown with the plain friend view, the same
                        // one the Friend entry uses.
                        ["FriendGroupMember"]=new TreeNodeStore(()=>new TreeNode("标签分组好友",ResType.UserAccount)
                        {
                            ViewService = WeChatViewConfig.FriendViewConfig
                        })
                    }
                },
                ["MiniProgram"] = new TreeNodeStore(()=>new TreeNode("小程序",ResType.AF_Friend)
                {
                    ViewService = WeChatViewConfig.MiniProgramViewConfig
                }),
                ["Chat"] = new TreeNodeStore(()=>new TreeNode("聊天记录",ResType.Chat))
                {
                    ["ChatRecord"] = new TreeNodeStore(()=>new TreeNode("好友聊天",ResType.ChatRecord)
                    {
                        ViewService = WeChatViewConfig.ChatViewConfig
                    })
                    {
                        // Message is a child of ChatRecord, giving a conversation-then-content
                        // hierarchy; UnknownMessage below reuses the same message view but sits
                        // directly under Chat without a conversation level.
                        ["Message"]=new TreeNodeStore(()=>new TreeNode("聊天内容",ResType.ChatRecord)
                        {
                            ViewService = WeChatViewConfig.WeMessageViewConfig
                        })
                    },
                    ["UnknownMessage"]=new TreeNodeStore(()=>new TreeNode("未知消息",ResType.ChatRecord)
                    {
                        ViewService = WeChatViewConfig.WeMessageViewConfig
                    }),
                },
                ["Trade"] = new TreeNodeStore(()=>new TreeNode("交易记录",ResType.Transaction))
                {
                    ["RedEnvelopeRecord"] = new TreeNodeStore(()=>new TreeNode("红包记录",ResType.RedEnvelope)
                    {
                    })
                    {
                        // RedEnvelopeRecord's TreeNode initializer is empty, so it has no view and
                        // only acts as the parent of this Envelope entry; Transfer and SplitBill,
                        // which follow, share one transfer view.
                        ["Envelope"]=new TreeNodeStore(()=>new TreeNode("好友红包",ResType.RedEnvelope)
                        {
                            ViewService = WeChatViewConfig.WeRedEnvelopeViewConfig
                        })
                    },
                    ["Transfer"] = new TreeNodeStore(()=>new TreeNode("转账",ResType.Transfer)
                    {
                        ViewService = WeChatViewConfig.WeTransferViewConfig
                    }),
                    ["SplitBill"] = new TreeNodeStore(()=>new TreeNode("群收款",ResType.ReceivePayment)
                    {
                        ViewService = WeChatViewConfig.WeTransferViewConfig
                    }),
                },
                ["Dynamic"] = new TreeNodeStore(()=>new TreeNode("动态",ResType.Pyq))
                {
                    ["DynamicRecord"] = new TreeNodeStore(()=>new TreeNode("好友动态",ResType.Pyq)
                    {
                        ViewService = WeChatViewConfig.WeDynamicViewConfig
                    })
                },
                ["Channels"] = new TreeNodeStore(()=>new TreeNode("视频号",ResType.Wxvideo))
                {
                    ["ChannelRecord"] = new TreeNodeStore(()=>new TreeNode("好友动态",ResType.Wxvideo)
                    {
                        ViewService = WeChatViewConfig.WeFinderViewConfig
                    })
                }, 
                ["Favorites"]=new TreeNodeStore(()=>new TreeNode("收藏记录",ResType.Favorite)
                {
                    ViewService = WeChatViewConfig.WeFavoritesViewConfig
                }),
                ["SearchRecord"]=new TreeNodeStore(()=>new TreeNode("搜索记录",ResType.SearchRecord)
                {
                    ViewService = WeChatViewConfig.SearchViewConfig
                }),
                ["Story"]=new TreeNodeStore(()=>new TreeNode("时刻",ResType.Pyq)
                {
                    ViewService = WeChatViewConfig.WeDynamicViewConfig
                }),
                ["Bill"]=new TreeNodeStore(()=>new TreeNode("账单",ResType.Bill)
                {
                    ViewService = WeChatViewConfig.BillRecordViewConfig
                }),
                ["MonthBill"]=new TreeNodeStore(()=>new TreeNode("月账单",ResType.Transfer))
                {
                    ["ChildMonthBill"] = new TreeNodeStore(()=>new TreeNode("月账单",ResType.Bill)
                    {
                        ViewService = WeChatViewConfig.MonthBillRecordViewConfig
                    })
                },
                ["Resources"]=new TreeNodeStore(()=>new TreeNode("资源",ResType.AnnexResource))
                {
                    ["Image"] = new TreeNodeStore(()=>new TreeNode("图片",ResType.Field_Photo)
                    {
                        ViewService = WeChatViewConfig.ImageResouceViewConfig
                    }),
                    ["Video"] = new TreeNodeStore(()=>new TreeNode("视频",ResType.Field_Video)
                    {
                        ViewService = WeChatViewConfig.VideoResouceViewConfig
                    }),
                    ["Audio"] = new TreeNodeStore(()=>new TreeNode("语音",ResType.Field_Audio)
                    {
                        ViewService = WeChatViewConfig.AudioViewConfig
                    }),
                    ["Attachment"] = new TreeNodeStore(()=>new TreeNode("文件",ResType.Field_File)
                    {
                        ViewService = WeChatViewConfig.AttachmentViewConfig
                    }),
                    ["Link"] = new TreeNodeStore(()=>new TreeNode("链接",ResType.Field_Link)
                    {
                        ViewService = WeChatViewConfig.LinkViewConfig
                    }),
                    ["BusinessCard"] = new TreeNodeStore(()=>new TreeNode("名片",ResType.AF_Friend)
                    {
                        ViewService = WeChatViewConfig.BusinessCardViewConfig
                    }),
                },
                }
            };
            // Nothing here caches the store, so two calls give two separate layouts.
            return store;
        }

        public static TreeNodeStore GetStore(EnterpriseWeChatModule module)
        {
            // The root uses the coloured enterprise icon; as above, the factory defers building
            // the root TreeNode.
            var store = new TreeNodeStore(module, TreeNodeType.MainFunction, TreeNodeType.FileSource, () => new TreeNode("企业微信", ResType.CompanyWeChatColour))
            {
                ["Account"] = new TreeNodeStore(() => new TreeNode("账号信息", ResType.UserAccount))
                {
                    ["Child"] = new TreeNodeStore(() => new TreeNode("账号信息", ResType.UserAccount)
                    {
                        ViewService = WeChatViewConfig.AccountViewConfig
                    }),
                ["LoginDevice"] = new TreeNodeStore(() => new TreeNode("登录设备", ResType.PhoneDevice) { ViewService = WeChatViewConfig.LoginDeviceViewConfig }),

                ["Contact"] = new TreeNodeStore(() => new TreeNode("通讯录", ResType.Contact))
                {
                    ["Friend"] = new TreeNodeStore(() => new TreeNode("好友", ResType.AF_Friend)
                    {
                        ViewService = WeChatViewConfig.FriendViewConfig
                    }),
                    ["Group"] = new TreeNodeStore(() => new TreeNode("群组", ResType.AF_Group)
                    {
                        ViewService = WeChatViewConfig.WeGroupViewConfig
                    })
                    {
                        // Contact here holds only Friend and Group; GroupMember repeats the
                        // personal layout's key and view.
                        ["GroupMember"] = new TreeNodeStore(() => new TreeNode("群组好友", ResType.UserAccount)
                        {
                            ViewService = WeChatViewConfig.GroupMemberViewConfig
                        })
                    },
                },

                ["Chat"] = new TreeNodeStore(() => new TreeNode("聊天记录", ResType.Chat))
                {
                    ["ChatRecord"] = new TreeNodeStore(() => new TreeNode("好友聊天", ResType.ChatRecord)
                    {
                        ViewService = WeChatViewConfig.ChatViewConfig
                    })
                    {
                        // Same Chat/ChatRecord/Message nesting and views as the personal layout.
                        ["Message"] = new TreeNodeStore(() => new TreeNode("聊天内容", ResType.ChatRecord)
                        {
                            ViewService = WeChatViewConfig.WeMessageViewConfig
                        })
                    },
                    ["UnknownMessage"] = new TreeNodeStore(() => new TreeNode("未知消息", ResType.ChatRecord)
                    {
                        ViewService = WeChatViewConfig.WeMessageViewConfig
                    }),
                },

                ["TodoTask"] = new TreeNodeStore(() => new TreeNode("待办事项", ResType.NewsBoard)
                {
                    ViewService = WeChatViewConfig.TodoTaskViewConfig
                }),
                ["Reminder"] = new TreeNodeStore(() => new TreeNode("日程信息", ResType.ScheduleInfo)
                {
                    ViewService = WeChatViewConfig.ReminderViewConfig
                }),
                }
            };
            return store;
        }

        /// <summary>
        /// Asks the store for the node under key, scoped to the package, then replaces the header
        /// the factory gave it with the caller's text. Example: the user-account lookup passes
        /// store["Account"], key "a1kc" and header "N(a1)", so the node that the Account factory
        /// labels with its default header is shown as "N(a1)".
        /// </summary>
        public static TreeNode FindNode(CasePackage package, TreeNodeStore store, string header, string key)
        {
            var node = store.Get(package, key);
            node.Header = header;
            return node;
        }

        /// <summary>
        /// Same lookup, but keeps the header set by the store's factory, that is, the entry's
        /// default text.
        /// </summary>
        public static TreeNode FindNode(CasePackage package, TreeNodeStore store, string key)
        {
            var node = store.Get(package, key);
            return node;
        }

    }
}
