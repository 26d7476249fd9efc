// Test-only stand-in for the WPF start of a program (see PresentationFramework.csproj): Application runs
// OnStartup with the command-line arguments, then Mono's dispatcher until Shutdown; a window's named
// elements are made by LoadComponent; a label keeps its Content. Beside NFSE.exe it lets 012 run under Mono.
using System.Linq;
using System.Reflection;
using System.Windows.Threading;

namespace System.Windows
{
    public class StartupEventArgs : EventArgs
    {
        internal StartupEventArgs(string[] args) { Args = args; }
        public string[] Args { get; }
    }

    public class Application
    {
        private static Application _atual;
        private DispatcherFrame _quadro = new DispatcherFrame();

        public Application() { _atual = this; }

        /// <summary>The running program, or one made for a test that calls its classes directly.</summary>
        public static Application Current => _atual ?? new Application();

        protected virtual void OnStartup(StartupEventArgs e) { }

        public int Run()
        {
            OnStartup(new StartupEventArgs(Environment.GetCommandLineArgs().Skip(1).ToArray()));
            if (_quadro.Continue) Dispatcher.PushFrame(_quadro);
            return 0;
        }

        public void Shutdown() { _quadro.Continue = false; }

        /// <summary>Makes each named element of the screen (the fields of its generated code).</summary>
        public static void LoadComponent(object component, Uri resourceLocator)
        {
            foreach (FieldInfo campo in component.GetType().GetFields(BindingFlags.Instance | BindingFlags.NonPublic))
                if (typeof(Controls.ContentControl).IsAssignableFrom(campo.FieldType))
                    campo.SetValue(component, Activator.CreateInstance(campo.FieldType));
        }
    }

    public class Window : Controls.ContentControl
    {
        public void Show() { }
    }
}

namespace System.Windows.Controls
{
    public class ContentControl
    {
        public object Content { get; set; }
    }

    public class Label : ContentControl { }
}
