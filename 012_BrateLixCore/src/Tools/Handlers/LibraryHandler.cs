/*
 * Backs two library tools, adding an entry and searching entries, each over a store rooted at the
 * configured library directory. Adding is gated by the write flag in the server config and needs a
 * category, a title and at least one file. Searching has no such gate and takes an optional
 * category and a required query. Categories are checked against a fixed set of three names,
 * ignoring case.
 */
using BrateLix.Core.Abstractions;
using BrateLix.Core.Config;
using BrateLix.Core.Library;
using Newtonsoft.Json.Linq;

namespace BrateLix.Core.Tools.Handlers
{
    public static class LibraryHandler
    {
        /// <summary>
        /// ValidateCategory compares against these ignoring case; its error message lists the same
        /// names, so the two must change together.
        /// </summary>
        private static readonly string[] ValidCategories = { "explanations", "reviews", "edits" };

        /// <summary>
        /// The actionable remedy is returned as the textual content of a tool
        /// result (<c>Error</c>), never as a transport failure.
        /// </summary>
        public const string WritesDisabledMessage =
            "library writes are disabled. To enable them, set " +
            "OPENBOX_ALLOW_LIBRARY_WRITE=true in the \"env\" block of the MCP client's \"openbox\" server entry " +
            "(or in the environment, for the CLI) and restart the client.";

        public static ToolResult RunAdd(ServerConfig config, JObject args)
        {
            // Checked before any argument, so a disabled library answers with the remedy message
            // even when the arguments are invalid.
            if (!config.AllowLibraryWrite)
                return ToolResult.Error(ErrorCode.Internal, WritesDisabledMessage);

            string category = Args.RequiredString(args, "category");
            string title = Args.RequiredString(args, "title");
            var files = Args.OptionalStringList(args, "files");
            // Optional; a missing or non-object metadata value becomes null.
            var metadata = args["metadata"] as JObject;

            if (files == null || files.Count == 0)
                throw new ToolArgumentException("Missing required parameter: files");

            ValidateCategory(category);

            // A new store is built on each call, rooted at the configured library directory.
            var store = new LibraryStore(config.LibraryRoot);
            return ToolResult.Ok(store.Add(category, title, files, metadata));
        }

        public static ToolResult RunSearch(ServerConfig config, JObject args)
        {
            string category = Args.OptionalString(args, "category", null);
            string query = Args.RequiredString(args, "query");

            // An empty or missing category skips validation and is passed to the search as given.
            if (!string.IsNullOrEmpty(category))
                ValidateCategory(category);

            var store = new LibraryStore(config.LibraryRoot);
            return ToolResult.Ok(store.Search(category, query));
        }

        private static void ValidateCategory(string category)
        {
            bool valid = false;
            foreach (string c in ValidCategories)
            {
                if (string.Equals(c, category, System.StringComparison.OrdinalIgnoreCase))
                {
                    valid = true;
                    break;
                }
            }
            if (!valid)
                throw new ToolArgumentException(
                    "Parameter 'category' must be one of: explanations, reviews, edits.");
        }
    }
}
