/*
 * Maps each key to a list of values, creating the list on the key's first Add, and can pick out
 * keys that hold more than one value.
 */
using System.Collections.Generic;

public class MultiValueDictionary<T, U> : Dictionary<T, List<U>>
{
    new public void Add(T key, U value)
    {
        if (!ContainsKey(key))
        {
            base.Add(key, new List<U>());
        }
        this[key].Add(value);
    }
    /// <summary>
    /// A key qualifies only when its list has two or more entries; for example, a key added with
    /// "a" then "b" qualifies.
    /// </summary>
    public List<T> KeysWithDuplicates()
    {
        List<T> ret = new List<T>();
        foreach (KeyValuePair<T, List<U>> kvp in this)
        {
            if (kvp.Value.Count > 1)
            {
                ret.Add(kvp.Key);
            }
        }
        return ret;
    }
    public MultiValueDictionary<T, U> ValuesWithDuplicates()
    {
        var ret = new MultiValueDictionary<T, U>();
        foreach (T key in KeysWithDuplicates())
        {
            // This stores the existing List<U> object itself, so the new map and this one share
            // each list.
            ret.Add(key, this[key]);
        }
        return ret;
    }
}
