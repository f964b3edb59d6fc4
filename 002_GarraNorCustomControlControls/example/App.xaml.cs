using System.Windows;

namespace GarraNor.CustomControl.Example
{
    public partial class App : Application
    {
    }
}
