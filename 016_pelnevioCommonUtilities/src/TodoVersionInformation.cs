/*
 * Holds one settable string of update information, which is null until assigned, with no other
 * behavior.
 */
namespace pelnevio.Common.Utilities
{
    public class TodoVersionInformation
    {
        private string _UpdateInformation;

        public string UpdateInformation
        {
            get
            {
                return _UpdateInformation;
            }

            set
            {
                _UpdateInformation = value;
            }
        }
    }
}
