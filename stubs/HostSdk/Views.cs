// Stands for the host program's SDK: table views, their columns, and the WPF parts a module adds to the host window.
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using LightKit.Binder;
using PA.InfraLib.Files;
using VALVAVEX.ModuleCommon.Components.ChatTemplates;
using VALVAVEX.ModuleCommon.Models;
using VALVAVEX.ModuleCommon.ViewServices;
using VALVAVEX.UICore.Controls;

namespace VALVAVEX.ModuleCommon.ViewServices
{
    /// <summary>
    /// Imitates the host SDK parts a module builds on: table view services holding a node, a column
    /// list and a double-click command; column types; the sidebar tab strip; context menu entries;
    /// and the main window. Most members only hold values. Setting SelectedItems raises
    /// SelectedItemsChanged. CommonMenu's export entry copies the FileNode's file to a path picked
    /// in a save dialog. ShowChildWindow makes the main window the owner of the window it shows.
    /// </summary>
    public enum CommandType { DoubleClick }

    public interface IViewService { string Name { get; } TreeNode Node { get; set; } }

    /// <summary>A view the host puts in the main region for a node.</summary>
    public interface IViewComponent { void InitializeComponent(IViewService service); }

    /// <summary>A table of a node's records: one column a property path.</summary>
    public class TableViewService : IViewService
    {
        private object _selectedItems;
        public string Name { get; set; }
        public TreeNode Node { get; set; }
        public TableColumnCollection Columns { get; set; }
        public Command<(CommandType type, TreeNode node, object obj)> DoubleClickCommand { get; set; }
        public event EventHandler SelectedItemsChanged;
        public object SelectedItems { get => _selectedItems; set { _selectedItems = value; SelectedItemsChanged?.Invoke(this, EventArgs.Empty); } }
    }

    public class ChatViewService : TableViewService { }
    public class DynamicViewService : TableViewService { public ChatConfig Config { get; set; } }
    public class FavoritesViewService : TableViewService { public ChatConfig Config { get; set; } }
    public class CustomViewService<T> : TableViewService { public CustomViewService(bool withTable) { } }

    public class TableColumnCollection : List<TableColumn>
    {
        public bool EnabledSourceAppColumn { get; set; } = true;
        public bool EnabledTagColumn { get; set; } = true;
        public TableColumnCollection SetOptions(Action<TableColumnCollection> options) { options(this); return this; }
    }

    public class TableColumn
    {
        public TableColumn(string header, int width, string path) { Path = path; }
        public string Path { get; }
    }

    public class TableImageColumn : TableColumn
    {
        public TableImageColumn(string header, string path) : this(header, -1, path) { }
        public TableImageColumn(string header, int width, string path) : base(header, width, path) { }
    }

    public class TableDateTimeColumn : TableColumn { public TableDateTimeColumn(string header, string path) : base(header, 150, path) { } }
    public class TableVideoColumn : TableColumn { public TableVideoColumn(string header, int width, string path) : base(header, width, path) { } }
    public class TableAudioColumn : TableColumn { public TableAudioColumn(string header, string path) : base(header, -1, path) { } }

    public class TableSizeColumn : TableColumn { public TableSizeColumn(string header, int width, string path, string displayPath) : base(header, width, path) { } }

    public class TableDeleteCountColumn : TableColumn
    {
        public TableDeleteCountColumn(string header, int width, string path) : base(header, width, path) { }
        public TableDeleteCountColumn SetDeleteMessageColumn() => this;
    }
}

namespace VALVAVEX.ModuleCommon.Components.ChatTemplates
{
    /// <summary>Paths of the avatar and name shown beside each record of a chat-like view.</summary>
    public class ChatConfig { public string HeadPortrait { get; set; } public string Username { get; set; } }
}

namespace VALVAVEX.ModuleCommon.CommonComponents.Media.Views.Resources
{
    public class ImageComponent { }
    public class VideoComponent { }
}

namespace VALVAVEX.ModuleCommon.Views.Components
{
    /// <summary>A tab strip of the sidebar.</summary>
    public class TabComponent : TabControl
    {
        public void AddComponent(string header, FrameworkElement content) => Items.Add(new TabItem { Header = header, Content = content });
    }

    /// <summary>Previews of the selected record.</summary>
    public class ChatSideComponent : ContentControl { }
    public class DynamicSideComponent : ContentControl { }
    public class FavoriteSideComponent : ContentControl { }
}

namespace VALVAVEX.ModuleCommon.Common
{
    /// <summary>A module's part of the host window: sidebar tabs and table context menus.</summary>
    public abstract class ModuleViewBase
    {
        public abstract IEnumerable<FrameworkElement> CreateSidebarComponents(IViewService service);
        public abstract void TableMenuOpening(IViewService service, LightContextMenu menu, object data);
    }

    public static class CommonMenu
    {
        /// <summary>Adds an entry that saves a copy of the file where the user chooses.</summary>
        public static void AddExport(LightContextMenu menu, FileNode file)
        {
            menu.Items.Add(new LightMenuItem
            {
                Header = "导出",
                Action = o =>
                {
                    var dialog = new Microsoft.Win32.SaveFileDialog { FileName = Path.GetFileName(file.AbsolutePath) };
                    if (dialog.ShowDialog() == true) File.Copy(file.AbsolutePath, dialog.FileName, true);
                }
            });
        }
    }
}

namespace VALVAVEX.UICore
{
    public class MainWindowHost : Window
    {
        public void ShowChildWindow(Window window, bool modal)
        {
            window.Owner = this;
            if (modal) window.ShowDialog(); else window.Show();
        }
    }

    public static class ValvavexApp { public static MainWindowHost MainWindow => (MainWindowHost)Application.Current.MainWindow; }
}

namespace VALVAVEX.UICore.Controls
{
    public class LightContextMenu { public List<object> Items { get; } = new List<object>(); }
    public class LightMenuItem { public object Header { get; set; } public object Icon { get; set; } public Action<object> Action { get; set; } }
    public class PWindow : Window { }
    /// <summary>Shows its items' locations on a map.</summary>
    public class MapPosition : ItemsControl { }
}
