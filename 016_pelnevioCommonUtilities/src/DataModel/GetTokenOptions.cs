/*
 * Options passed to token serialization; Default is a shared, replaceable instance whose ValueOnly
 * flag starts false.
 */
namespace pelnevio.Common.Utilities.DataModel
{
    public class GetTokenOptions
    {
        private static GetTokenOptions _Default;

        public static GetTokenOptions Default { get => _Default; set => _Default = value; }
        static GetTokenOptions()
        {
            Default = new GetTokenOptions();
        }


        public bool ValueOnly = false;
    }
}
