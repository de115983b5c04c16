// Newtonsoft.Json.Mitero is the maker's renamed copy of Newtonsoft.Json: the served package does
// its work. The files' "using Newtonsoft.Json.Mitero(.Linq);" name these two namespaces, declared
// here empty; the project file's global usings bring in the served package's types.
namespace Newtonsoft.Json.Mitero { }
namespace Newtonsoft.Json.Mitero.Linq { }
