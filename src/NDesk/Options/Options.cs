/*
 * Declares a key/value option callback and whether options take no, optional or required values.
 */
namespace NDesk.Options
{
    public delegate void OptionAction<TKey, TValue>(TKey key, TValue value);

    public enum OptionValueType
    {
        None = 0,
        Optional = 1,
        Required = 2,
    }
}
