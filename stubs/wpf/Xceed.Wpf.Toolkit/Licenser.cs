// Stand-in for Xceed.Wpf.Toolkit.Licenser (the licence entry point of Xceed's WPF Toolkit): the program
// hands the component its configured licence key here at startup (dalviRex Licenser.Init). The
// stand-in only keeps the key; it makes and checks none.
namespace Xceed.Wpf.Toolkit
{
    public static class Licenser
    {
        public static string LicenseKey { get; set; }
    }
}
