/*
 * Shows the first selected row of a table view as this control's DataContext and refreshes it on
 * each selection change.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using VALVAVEX.ModuleCommon.Models;
using VALVAVEX.ModuleCommon.ViewServices;
using VALVAVEX.ModuleCommon.ViewServices.Configs;
using VALVAVEX.ModuleCommon.Views;

namespace VALVAVEX.Modules.WeChatComponent
{
    /// <summary>
    /// MemberComponent.xaml 的交互逻辑
    /// </summary>
    public partial class MemberComponent : UserControl, IViewComponent
    {
        private TableViewService service;

        public MemberComponent()
        {
            this.InitializeComponent();


        }
        /// <summary>
        /// Non-table services leave the control unsubscribed; the direct handler call applies the
        /// selection that is present now.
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
            this.DataContext = ((object[])this.service.SelectedItems).FirstOrDefault();
        }
    }
}
