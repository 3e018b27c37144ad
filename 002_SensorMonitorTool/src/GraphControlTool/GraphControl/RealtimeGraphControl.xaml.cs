/*
 * A graph user control with two display switches, ShowAxis and ShowLegend, both dependency
 * properties that default to true. It also exposes two observable collections, of GraphLegend and
 * GraphAxis instances, for its XAML to bind to. Setting DataContext to the control itself makes
 * these properties the binding source. The collection properties have only getters, so each
 * collection instance lasts as long as the control. Callers add and remove items, and
 * ObservableCollection raises a change notification for each such edit.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Threading;

namespace GraphControlTool.GraphControl
{
    /// <summary>
    /// Interaction logic for RealtimeGraphControl.xaml
    /// </summary>
    public partial class RealtimeGraphControl : UserControl
    {
        #region Properties

        /// <summary>
        /// Registered under the name "ShowAxis" so that the ShowAxis wrapper's GetValue and
        /// SetValue reach it; the metadata default of true applies until a value is set.
        /// </summary>
        private static readonly DependencyProperty ShowAxisProperty = DependencyProperty.Register(
            "ShowAxis",
            typeof(bool),
            typeof(RealtimeGraphControl),
            new PropertyMetadata(true)
        );

        private static readonly DependencyProperty ShowLegendProperty = DependencyProperty.Register(
            "ShowLegend",
            typeof(bool),
            typeof(RealtimeGraphControl),
            new PropertyMetadata(true)
        );

        public ObservableCollection<GraphLegend> Legends
        {
            get
            {
                return legends;
            }
        }

        public ObservableCollection<GraphAxis> AxisList
        {
            get
            {
                return axisList;
            }
        }

        public bool ShowAxis
        {
            get { return (bool)GetValue(ShowAxisProperty); }
            set { SetValue(ShowAxisProperty, value); }
        }

        public bool ShowLegend
        {
            get { return (bool)GetValue(ShowLegendProperty); }
            set { SetValue(ShowLegendProperty, value); }
        }




        #endregion

        private List<SolidColorBrush> colorList = new List<SolidColorBrush>
            {
                new SolidColorBrush(Colors.Green), 
                new SolidColorBrush(Colors.Blue), 
                new SolidColorBrush(Colors.Red), 
                new SolidColorBrush(Colors.Aqua), 
                new SolidColorBrush(Colors.Lime),
                new SolidColorBrush(Colors.LightSkyBlue), 
                new SolidColorBrush(Colors.LightPink), 
                new SolidColorBrush(Colors.Orange), 
                new SolidColorBrush(Colors.Purple), 
                new SolidColorBrush(Colors.Yellow) 
            };

        /// <summary>
        /// Both collections are created by field initializers, which run before the constructor
        /// body, and are never reassigned here, so Legends and AxisList never return null.
        /// </summary>
        private ObservableCollection<GraphLegend> legends = new ObservableCollection<GraphLegend>();
        private ObservableCollection<GraphAxis> axisList = new ObservableCollection<GraphAxis>();

        public RealtimeGraphControl()
        {
            InitializeComponent();
            DataContext = this;
        }
    }
}
