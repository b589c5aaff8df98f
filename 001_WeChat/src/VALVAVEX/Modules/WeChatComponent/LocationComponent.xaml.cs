/*
 * Binds the first selected table row to this control and, on a button click, opens a map window
 * for that row when it is a coordinate. InitializeComponent hooks the table's selection event,
 * Service_SelectedItemsChanged keeps DataContext current, and LightButton_Click passes it to
 * PreViewMap.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using LightKit.Binder;
using Coordinate = PA.InfraLib.Models.Locations.Coordinate;
using VALVAVEX.ModuleCommon.Models;
using VALVAVEX.ModuleCommon.ViewServices;
using VALVAVEX.UICore;
using VALVAVEX.UICore.Controls;
using VALVAVEX.UICore.Extensions;
using VALVAVEX.UICore.Services;
using PA.InfraLib.ModelsV2.Base;

namespace VALVAVEX.Modules.WeChatComponent
{
    /// <summary>
    /// LocationComponent.xaml 的交互逻辑
    /// </summary>
    public partial class LocationComponent : UserControl, IViewComponent
    {
        private TableViewService service;

        public LocationComponent()
        {
            this.InitializeComponent();


        }
        /// <summary>
        /// Non-table services are ignored; the first handler call picks up the current selection.
        /// </summary>
        public void InitializeComponent(IViewService service)
        {
            if (service is TableViewService tableViewService) this.service = tableViewService;
            else return;

            this.service.SelectedItemsChanged += this.Service_SelectedItemsChanged;
            this.Service_SelectedItemsChanged(null, null);
        }
        public Command<object> ClickCommand
        {
            get;
            set;
        }
        private void Service_SelectedItemsChanged(object sender, EventArgs e)
        {
            if (this.service is null) return;
            this.DataContext = ((object[])this.service.SelectedItems).FirstOrDefault();
        }

        private void LightButton_Click(object sender, RoutedEventArgs e)
        {
            // The as cast gives null when the row is not a Locations.Coordinate, which PreViewMap
            // treats as nothing to show.
            PreViewMap(this.DataContext as Coordinate);
        }

        private void PreViewMap(Coordinate obj)
        {
            if (obj == null) return;
            // A null latitude or longitude counts as 0, so a point with either value missing or 0,
            // such as latitude 0 and longitude 120, opens no map.
            if (obj is Coordinate cds && ((cds.Latitude ?? 0) != 0 && (cds.Longitude ?? 0) != 0))
            {
                var l = new PA.InfraLib.ModelsV2.Base.Location();

                // The ModelsV2 coordinate takes longitude first, and Converter(true) runs on it
                // before it goes into the Location.
                var c = new PA.InfraLib.ModelsV2.Base.Coordinate(cds.Longitude.Value, cds.Latitude.Value);
                c.Converter(true);
                l.Coordinate = c;
                ValvavexApp.MainWindow.ShowChildWindow(new PWindow
                {
                    Title = $"地图: {l.Coordinate}",
                    Content = new MapPosition { ItemsSource = new[] { l } },
                    Height = 660,
                    Width = 800
                }, true);
            }
        }

    }
}
