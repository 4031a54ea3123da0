// Stand-in for the UI toolkit Pelrenor.UX.WPF.Controls (not served): plain WPF controls with only the
// members that 002 uses. UxtWindow is a window with a help command, UxtContent lays out a header,
// the content and a footer whose heights can be animated, HomeMenuItem is an entry of the home menu,
// UxtAboutBox is the about window.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;

namespace Pelrenor.UX.WPF.Controls
{
    public class UxtWindow : Window
    {
        public ICommand HelpCommand { get; set; }
        public bool IsHelpEnabled { get; set; } = true;

        public UxtWindow()
        {
            // F1 runs the window's help command while help is enabled.
            InputBindings.Add(new KeyBinding(new HelpKey(this), Key.F1, ModifierKeys.None));
        }

        private sealed class HelpKey : ICommand
        {
            private readonly UxtWindow mobjWindow;
            public HelpKey(UxtWindow window) { mobjWindow = window; }
            public event System.EventHandler CanExecuteChanged { add { } remove { } }
            public bool CanExecute(object parameter) => mobjWindow.IsHelpEnabled && mobjWindow.HelpCommand != null;
            public void Execute(object parameter) => mobjWindow.HelpCommand?.Execute(parameter);
        }
    }

    public class UxtAboutBox : Window
    {
    }

    public class UxtContent : ContentControl
    {
        public static readonly DependencyProperty HeaderProperty = DependencyProperty.Register("Header", typeof(object), typeof(UxtContent));
        public static readonly DependencyProperty FooterProperty = DependencyProperty.Register("Footer", typeof(object), typeof(UxtContent));
        public static readonly DependencyProperty HeaderHeightProperty = DependencyProperty.Register("HeaderHeight", typeof(double), typeof(UxtContent), new PropertyMetadata(80.0));
        public static readonly DependencyProperty FooterHeightProperty = DependencyProperty.Register("FooterHeight", typeof(double), typeof(UxtContent), new PropertyMetadata(45.0));

        public object Header { get => GetValue(HeaderProperty); set => SetValue(HeaderProperty, value); }
        public object Footer { get => GetValue(FooterProperty); set => SetValue(FooterProperty, value); }
        public double HeaderHeight { get => (double)GetValue(HeaderHeightProperty); set => SetValue(HeaderHeightProperty, value); }
        public double FooterHeight { get => (double)GetValue(FooterHeightProperty); set => SetValue(FooterHeightProperty, value); }

        static UxtContent()
        {
            // Header on top, footer at the bottom, the content in between.
            var panel = new FrameworkElementFactory(typeof(DockPanel));
            panel.AppendChild(Part(HeaderProperty, HeaderHeightProperty, Dock.Top));
            panel.AppendChild(Part(FooterProperty, FooterHeightProperty, Dock.Bottom));
            panel.AppendChild(new FrameworkElementFactory(typeof(ContentPresenter)));
            TemplateProperty.OverrideMetadata(typeof(UxtContent), new FrameworkPropertyMetadata(new ControlTemplate(typeof(UxtContent)) { VisualTree = panel }));
        }

        private static FrameworkElementFactory Part(DependencyProperty content, DependencyProperty height, Dock dock)
        {
            var part = new FrameworkElementFactory(typeof(ContentPresenter));
            part.SetValue(DockPanel.DockProperty, dock);
            part.SetBinding(ContentPresenter.ContentProperty, new Binding(content.Name) { RelativeSource = RelativeSource.TemplatedParent });
            part.SetBinding(FrameworkElement.HeightProperty, new Binding(height.Name) { RelativeSource = RelativeSource.TemplatedParent });
            return part;
        }
    }

    public class HomeMenuItem
    {
        public string Text { get; set; }
        public ICommand Command { get; set; }
        public bool IsSeparator { get; set; }
        public ObservableCollection<HomeMenuItem> Items { get; } = new ObservableCollection<HomeMenuItem>();
    }
}
