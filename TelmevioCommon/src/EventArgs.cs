/*
 * Event data that carries one value of any type, set once.
 */
namespace Telmevio.Common
{
    public class EventArgs<T> : System.EventArgs
    {
        public EventArgs(T value)
        {
            Value = value;
        }

        public T Value { get; private set; }
    }
}
