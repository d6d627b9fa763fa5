/*
 * Declares an empty class in this namespace, with no members.
 */
namespace TorbeRo
{
    public class PlaceholderInstaller
    {
    }
}
