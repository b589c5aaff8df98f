/*
 * Supplies the module's UI hooks. Sidebar tabs are chosen by the name of the current node's view
 * configuration, and context-menu items are chosen by the type of the clicked row. The menu
 * actions for chats, groups and friend groups walk the current node's tree and open every node
 * whose Name equals a key built from the record. Message rows in the message view get an export
 * item when their audio file node has an absolute path.
 */
using LightKit.Navigator.Region;
using Microsoft.Win32;
using PA.InfraLib.Base;
using PA.InfraLib.ModelsV2.IM;
using PA.InfraLib.ModelsV2.IM.WeChat;
using PA.InfraLib.ModelsV2.IM.WeChat.CSharp;
using VALVAVEX.Comm;
using VALVAVEX.Comm.Document;
using VALVAVEX.InfraLib.Base.Interface;
using VALVAVEX.Modules.Comm;
using VALVAVEX.Modules.WeChatComponent.ModuleInstances;
using VALVAVEX.ModuleCommon.Common;
using VALVAVEX.ModuleCommon.Components.ChatTemplates;
using VALVAVEX.ModuleCommon.Interfaces;
using VALVAVEX.ModuleCommon.Services;
using VALVAVEX.ModuleCommon.ViewServices;
using VALVAVEX.ModuleCommon.Views.Components;
using VALVAVEX.Resources;
using VALVAVEX.UICore.Controls;
using VALVAVEX.Utilities;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;
using PA.InfraLib.ModelsV2.Base;
using PA.InfraLib.ModelsV2.Base.Content;
using Common;
using VALVAVEX.InfraLib.Base;
using VALVAVEX.Modules.Media.Docment;
using VALVAVEX.ModuleCommon.Models;
using VALVAVEX.Modules.Media.View;
using VALVAVEX.UICore.Models;
using Message = PA.InfraLib.ModelsV2.Base.Message;
using User = PA.InfraLib.ModelsV2.Base.User;

namespace VALVAVEX.Modules.WeChatComponent
{
    /// <summary>
    /// Module view for the chat app. It decides which preview or member tab sits beside a table and
    /// what a table row's right-click menu offers.
    /// </summary>
    public class WeChatModuleView : ModuleViewBase
    {
        /// <summary>
        /// Region service instance that every menu action uses to open the matched node.
        /// </summary>
        private readonly RegionService regionService = RegionService.GetInstance();

        /// <summary>
        /// The checks are separate ifs, not else-ifs, so each matching check yields its own tab and
        /// an unmatched view name yields nothing.
        /// </summary>
        public override IEnumerable<FrameworkElement> CreateSidebarComponents(IViewService service)
        {
            if (service.Node.ViewService.Name == "WeGroupViewConfig")
            {
                var tab = new TabComponent();
                tab.AddComponent("群成员", new MemberComponent());
                yield return tab;
            }
            if (service.Node.ViewService.Name == "WeFriendGroupViewConfig")
            {
                var tab = new TabComponent();
                tab.AddComponent("成员", new FriendGroupComponent());
                yield return tab;
            }
            if (service.Node.ViewService.Name == "WeMessageViewConfig")
            {
                var tab = new TabComponent();
                tab.AddComponent("预览", new ChatSideComponent());
                yield return tab;
            }
            // These attachment and transfer views all reuse the chat preview, presumably so the
            // related message can be shown.
            if (service.Node.ViewService?.Name == "WeRedEnvelopeViewConfig" ||
                service.Node.ViewService.Name == "WeTransferViewConfig" ||
                service.Node.ViewService.Name == "ImageResouceViewConfig" ||
                service.Node.ViewService.Name == "VideoResouceViewConfig" ||
                service.Node.ViewService.Name == "AudioViewConfig" ||
                service.Node.ViewService.Name == "BusinessCardViewConfig" ||
                service.Node.ViewService.Name == "LinkViewConfig" ||
                service.Node.ViewService.Name == "AttachmentViewConfig")
            {
                var tab = new TabComponent();
                tab.AddComponent("预览", new ChatSideComponent());
                yield return tab;
            }

            if (service.Node.ViewService.Name == "WeDynamicViewConfig")
            {
                var tab = new TabComponent();
                tab.AddComponent("预览", new DynamicSideComponent());
                yield return tab;
            }
            if (service.Node.ViewService.Name == "WeFavoritesViewConfig")
            {
                var tab = new TabComponent();
                tab.AddComponent("预览", new FavoriteSideComponent());
                yield return tab;
            }
            // This compares the view service object itself rather than its Name, so it can match
            // independently of the name check above.
            if (service.Node.ViewService == WeChatViewConfig.WeFriendGroupViewConfig)
            {
                var tab = new TabComponent();
                tab.AddComponent("预览", new FriendGroupComponent());
                yield return tab;
            }
        }

        /// <summary>
        /// Each type test runs on its own, so an object matching several types receives each item.
        /// Message export is offered only inside the message view.
        /// </summary>
        public override void TableMenuOpening(IViewService service, LightContextMenu menu, object data)
        {
            if (data is Chat chat)
            {
                AddMenuItem(service, menu, chat);
            }

            if (data is PA.InfraLib.ModelsV2.IM.WeChat.Group group)
            {
                AddMenuItem(service, menu, group);
            }
            if (data is FriendGroup friendGroup)
            {
                AddMenuItem(service, menu, friendGroup);
            }
            if (service.Node.ViewService.Name == "WeMessageViewConfig" && data is Message message)
            {
                AddMenuItem(menu, message);
            }
        }

        /// <summary>
        /// Adds "查看标签成员". On click it opens nodes named ModelID + SourceApp + Deleted in their
        /// ToString forms; for example, ModelID 5 and SourceApp "A" give "5A" followed by Deleted's
        /// text.
        /// </summary>
        private void AddMenuItem(IViewService service, LightContextMenu menu, FriendGroup friendGroup)
        {
            menu.Items.Add(new LightMenuItem()
            {
                Header = "查看标签成员",
                Icon = new BitmapImage(Res.Get(ResType.Pic_Other_129)),
                Action = c =>
                {
                    // Every node in the walk whose name matches is opened, not just the first one.
                    service.Node.ForEach(item =>
                    {
                        if (item.Name == $"{friendGroup.ModelID}{friendGroup.SourceApp}{friendGroup.Deleted}")
                            regionService.Open(item);
                    }, true);
                }
            });
        }

        /// <summary>
        /// Adds "查看群成员". It opens nodes whose Name equals the group's ModelID as a string.
        /// </summary>
        private void AddMenuItem(IViewService service, LightContextMenu menu, PA.InfraLib.ModelsV2.IM.Group group)
        {
            menu.Items.Add(new LightMenuItem()
            {
                Header = "查看群成员",
                Icon = new BitmapImage(Res.Get(ResType.Pic_Other_129)),
                Action = c =>
                {
                    service.Node.ForEach(item =>
                    {
                        if (item.Name == group.ModelID.ToString())
                            regionService.Open(item);
                    }, true);
                }
            });
        }

        /// <summary>
        /// Adds "查看聊天". It opens nodes named ModelID immediately followed by UniqueModelID, with no
        /// separator between them.
        /// </summary>
        private void AddMenuItem(IViewService service, LightContextMenu menu, Chat chat)
        {
            menu.Items.Add(new LightMenuItem()
            {
                Header = "查看聊天",
                Icon = new BitmapImage(Res.Get(ResType.Pic_Other_129)),
                Action = c =>
                {
                    service.Node.ForEach(item =>
                    {
                        // The key does not depend on the visited node, yet it is rebuilt for every
                        // node in the walk.
                        var check = $"{chat.ModelID}{chat.UniqueModelID}";
                        if (item.Name == check)
                            regionService.Open(item);
                    }, true);
                }
            });
        }

        /// <summary>
        /// Offers an export for the first matching content type: voice, plain audio, or the audio
        /// part of mixed content. The null-conditional chain skips the export when any link is
        /// missing or the absolute path is empty.
        /// </summary>
        private void AddMenuItem(LightContextMenu menu, Message message)
        {
            if (message.Content is VoiceContent voiceContent)
            {
                var fileNode = voiceContent.Value?.FilePathNode;
                if (fileNode != null && !string.IsNullOrEmpty(fileNode.AbsolutePath))
                    CommonMenu.AddExport(menu, fileNode);
            }
            if (message.Content is AudioContent audioContent)
            {
                var fileNode = audioContent.Value?.FilePathNode;
                if (fileNode != null && !string.IsNullOrEmpty(fileNode.AbsolutePath))
                    CommonMenu.AddExport(menu, fileNode);
            }
            if (message.Content is MixedContent mixedContent)
            {
                // Mixed content exports only its Audio part, so a mixed message without audio adds
                // no menu item.
                var fileNode = mixedContent.Audio?.Value?.FilePathNode;
                if (fileNode != null && !string.IsNullOrEmpty(fileNode.AbsolutePath))
                    CommonMenu.AddExport(menu, fileNode);
            }
        }
    }
}
