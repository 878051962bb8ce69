/*
 * Declares an empty public class with no members or behavior.
 */
namespace ClearScriptWrapper
{
    public class Class1
    {
    }
}
