namespace UINext.Views
{
    /// <summary>
    /// Interaction logic for UnitsDropDown.xaml: chooses the units of the selected items (its
    /// DataContext, a UnitsDropdownVM, whose Save and UseExpected commands close the window).
    /// </summary>
    public partial class UnitsDropDown
    {
        public UnitsDropDown()
        {
            InitializeComponent();
        }
    }
}
