namespace Newtonsoft.Json.Mitero
{
    /// <summary>
    /// Newtonsoft.Json.Mitero is the maker's renamed copy of Newtonsoft.Json. The project takes the
    /// served Newtonsoft.Json package instead and imports its namespace for every file (see the
    /// project file); this type only gives the old namespace a place.
    /// </summary>
    internal static class MiteroJson
    {
    }
}
