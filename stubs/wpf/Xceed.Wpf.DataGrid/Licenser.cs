// Stand-in for Xceed.Wpf.DataGrid.Licenser (the licence entry point of Xceed's WPF DataGrid): the program
// hands the component its configured licence key here at startup (dalviRex Licenser.Init). The
// stand-in only keeps the key; it makes and checks none.
namespace Xceed.Wpf.DataGrid
{
    public static class Licenser
    {
        public static string LicenseKey { get; set; }
    }
}
