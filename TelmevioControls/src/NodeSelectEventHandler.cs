/*
 * Declares a delegate type for parameterless handlers that return nothing.
 */
namespace Telmevio.Controls
{
    public delegate void NodeSelectEventHandler();
}
