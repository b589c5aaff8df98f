/*
 * Shows the first selected row of a table view as this control's DataContext and refreshes it
 * whenever the selection changes.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using LightKit.Binder;
using VALVAVEX.ModuleCommon.Models;
using VALVAVEX.ModuleCommon.ViewServices;
using VALVAVEX.ModuleCommon.ViewServices.Configs;
using VALVAVEX.UICore.Services;

namespace VALVAVEX.Modules.WeChatComponent
{
    /// <summary>
    /// FriendGroupComponent.xaml 的交互逻辑
    /// </summary>
    public partial class FriendGroupComponent : UserControl, IViewComponent
    {
        private TableViewService service;

        public FriendGroupComponent()
        {
            this.InitializeComponent();


        }
        /// <summary>
        /// Services that are not a TableViewService are ignored; the immediate handler call syncs
        /// with the selection that is already present.
        /// </summary>
        public void InitializeComponent(IViewService service)
        {
            if (service is TableViewService tableViewService)
            {
                this.service = tableViewService;
            }
            else
            {
                return;
            }

            this.service.SelectedItemsChanged += this.Service_SelectedItemsChanged;
            this.Service_SelectedItemsChanged(null, null);
        }
        private void Service_SelectedItemsChanged(object sender, EventArgs e)
        {
            if (this.service is null) return;
            // SelectedItems is cast to object[]; an empty selection sets DataContext to null.
            this.DataContext = ((object[])this.service.SelectedItems).FirstOrDefault();
        }
    }
}
