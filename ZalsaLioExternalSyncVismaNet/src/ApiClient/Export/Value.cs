/*
 * Wraps a single value so that JSON carries it as an object with a lowercase value member.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Export
{

    public struct Value<T>
    {
        public Value(T value)
        {
            this.value = value;
        }

        public T value { get; set; }
    }
}
