/*
 * A legend user control that holds one GraphItem in the TargetItem dependency property, which is
 * null by default, for its XAML to bind against.
 */
using System.Windows;
using System.Windows.Controls;

namespace GraphControlTool.GraphControl
{
    /// <summary>
    /// Interaction logic for GraphLegend.xaml
    /// </summary>
    public partial class GraphLegend : UserControl
    {
        private static readonly DependencyProperty TargetItemProperty = DependencyProperty.Register(
            "TargetItem",
            typeof(GraphItem),
            typeof(GraphLegend),
            new PropertyMetadata(null)
        );

        public GraphItem TargetItem
        {
            get { return (GraphItem)GetValue(TargetItemProperty); }
            set { SetValue(TargetItemProperty, value); }
        }

        public GraphLegend()
        {
            InitializeComponent();
            // With the control as its own DataContext, XAML bindings reach TargetItem directly,
            // and any DataContext inherited from the parent is replaced.
            DataContext = this;
        }

    }
}
