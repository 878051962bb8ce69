/*
 * A list of choices offered to a user, where each choice has a string ID, button text, an icon
 * name and an optional payload. Four shared static choices cover OK, Cancel, Yes and No. A
 * choice's meaning comes from its ID alone: Is maps the four reserved ID strings to
 * InteractionResults, and Equals compares IDs, so text and icon never affect either.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace pelnevio.Common.Utilities
{
    public class InteractionChoices : List<InteractionChoices.InteractionChoice>
    {
        public InteractionChoices(IEnumerable<InteractionChoice> collection)
            : base(collection)
        {

        }

        public class InteractionChoice
        {
            /// <summary>
            /// predefined choices for default interactions
            /// </summary>
            public static readonly InteractionChoice OK = new InteractionChoice("_OK") { Text = "OK", IconName="check-circle" };
            public static readonly InteractionChoice Cancel = new InteractionChoice("_CANCEL") { Text = "Abbrechen", IconName = "close-circle" };
            public static readonly InteractionChoice Yes = new InteractionChoice("_YES") { Text = "Ja", IconName="thumb-up" };
            public static readonly InteractionChoice No = new InteractionChoice("_NO") { Text = "Nein", IconName="thumb-down" };

            /// <summary>
            /// Other is the result for any ID that is not one of the four reserved strings.
            /// </summary>
            public enum InteractionResults
            {
                Yes,
                No,
                OK,
                Cancel,
                Other
            }


            private string _ID;
            private string _Text;

            private string _IconName;

            private object _Payload;

            /// <summary>
            /// string id of choice
            /// </summary>
            public string ID
            {
                get { return _ID; }
            }

            /// <summary>
            /// text for the button
            /// </summary>
            public string Text 
            {
                get { return _Text; }
                set { _Text = value; }
            }

            /// <summary>
            /// name for the icon
            /// </summary>
            public string IconName
            {
                get { return _IconName; }
                set { _IconName = value; }
            }


            /// <summary>
            /// any additional info the client might need
            /// </summary>
            public object Payload
            {
                get { return _Payload; }
                set { _Payload = value; }
            }

            /// <summary>
            /// get the result enum from this choice
            /// </summary>
            /// <returns></returns>
            private InteractionResults Result()
            {
                // The match is exact and case-sensitive, so a choice built as new
                // InteractionChoice("_YES") with its own Text still counts as Yes, while "_yes" or
                // a null ID falls to Other.
                switch(ID)
                {
                    case "_OK" :
                        return InteractionResults.OK;
                    case "_YES":
                        return InteractionResults.Yes;
                    case "_NO" :
                        return InteractionResults.No;
                    case "_CANCEL":
                        return InteractionResults.Cancel;
                    default:
                        return InteractionResults.Other;
                }
            }

            /// <summary>
            /// the the enum, check against the enum
            /// </summary>
            /// <param name="result"></param>
            /// <returns></returns>
            public bool Is(InteractionResults result)
            {
                return result == Result();
            }

            /// <summary>
            /// The ID can only be set here, so a choice's identity and result stay fixed for its
            /// lifetime.
            /// </summary>
            public InteractionChoice(string id)
            {
                _ID = id;
            }


            public override string ToString()
            {
                return string.Format("{0} ({1})", Text, ID);
            }

            public override bool Equals(object obj)
            {
                try
                {
                    if (obj != null && obj is InteractionChoice)
                    {
                        // Only the IDs are compared; two choices with different Text or Payload
                        // but the same ID are equal.
                        return string.Compare(((InteractionChoice)obj).ID, ID) == 0;
                    }
                }
                catch (Exception)
                {
                    return false;
                }

                return false;
            }
        }

    }


}
