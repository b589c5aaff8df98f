// Stands for the host program's SDK: its LightKit UI library (command binding, a button), written from what the plug-in module uses.
using System;

namespace LightKit.Binder
{
    /// <summary>A command that runs the action it was made with.</summary>
    public class Command<T>
    {
        private readonly Action<T> _execute;
        public Command(Action<T> execute) { _execute = execute; }
        public void Execute(T parameter) => _execute(parameter);
    }
}

namespace LightKit.Controls
{
    public class LightButton : System.Windows.Controls.Button { }
}

// Imported by the module, nothing taken from them.
namespace LightKit.Binder.Contracts { public static class Unused { } }
namespace LightKit.Composition { public static class Unused { } }
namespace LightKit.Navigator.Region { public static class Unused { } }
