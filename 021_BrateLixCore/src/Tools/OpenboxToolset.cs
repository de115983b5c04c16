/*
 * Builds the catalog of tools the server advertises, pairing each tool's JSON Schema, assembled
 * through ToolBuilder, with a handler closure over the engine, config or live bridge. Every
 * handler passes through Wrap, so engine failures and unexpected exceptions come back as error
 * results. The schema is metadata only: Tool.Execute hands raw arguments straight to the handler,
 * which must read and check them itself through Args. Defaults and bounds advertised here
 * therefore only hold if each handler applies the same values.
 */
using System;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Config;
using BrateLix.Core.Tools.Handlers;
using Newtonsoft.Json.Linq;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// Builds the Openbox tool registry, wiring an engine and config into each public tool. The diff tool
    /// is always registered; the live-session tools (open_in_openbox) are registered only when a
    /// <see cref="ILiveSessionBridge"/> is supplied.
    /// </summary>
    public static class OpenboxToolset
    {
        /// <summary>
        /// Registers the diff tool unconditionally and the live-session tools when a non-null
        /// <paramref name="liveBridge"/> is supplied. The library tools (library_add, library_search) are
        /// always registered.
        /// </summary>
        public static ToolRegistry Build(IOpenboxEngine engine, ServerConfig config, ILiveSessionBridge liveBridge = null)
        {
            // A new registry is created on every call. Registration order below becomes the order
            // of ToolRegistry.All and ToMetadataArray, and GetByName returns the first
            // case-insensitive name match.
            var registry = new ToolRegistry();

            // The lambda captures engine, so the handler reaches the engine only when the tool is
            // executed, not while the registry is built.
            registry.Register(new ToolBuilder("validate", "Parse, reference-check, and lint a model file; never builds Excel.", Wrap(a => ValidateHandler.Run(engine, a)))
                .AddParameter("model_path", "string", "Path to the model markup file.", true)
                .AddArrayParameter("checks", "string", "Checks to run (syntax, references, units, equation_consistency, placeholders, unused, unmerged_balances, style); default all.")
                .AddParameter("section", "string", "Optional section path to scope the results.")
                .Build());

            // The depth default of 0 and the detail default of "names" are only advertised. The
            // handler has to treat an absent value the same way for the schema to be accurate.
            registry.Register(new ToolBuilder("outline", "Return the model's sheet/section/item structure without reading the file into context.", Wrap(a => OutlineHandler.Run(engine, a)))
                .AddParameter("model_path", "string", "Path to the model markup file.", true)
                .AddParameter("section", "string", "Section path prefix to scope the outline.")
                .AddIntegerParameter("depth", "Depth of nested sections to include below the section filter; 0 or absent means unlimited.", defaultValue: 0, minimum: 0)
                .AddEnumParameter("detail", new[] { "names", "summary" }, "Level of item detail to include.", defaultValue: "names")
                .AddArrayParameter("kinds", "string", "Only include items whose kind intersects this list.")
                .Build());

            // The limit bounds come from the Paging constants, so the advertised range of 1 to
            // 1000 matches what Paging.Apply enforces. For example, Apply would clamp a limit of
            // 5000 to 1000 and turn 0 into the default 200.
            registry.Register(new ToolBuilder("get_items", "Return full item DTOs for named items or a section.", Wrap(a => GetItemsHandler.Run(engine, a)))
                .AddParameter("model_path", "string", "Path to the model markup file.", true)
                .AddArrayParameter("names", "string", "Exact item names to fetch; takes precedence over section.")
                .AddParameter("section", "string", "Section path to fetch all items from; ignored when names is given.")
                .AddEnumParameter("detail", new[] { "names", "summary", "full" }, "Level of item detail to include.", defaultValue: "full")
                .AddIntegerParameter("limit", "Maximum number of items to return.", defaultValue: Paging.DefaultLimit, minimum: 1, maximum: Paging.MaxLimit)
                .AddIntegerParameter("offset", "Number of items to skip before paging.", defaultValue: 0, minimum: 0)
                .Build());

            // The depth minimum is 1, unlike outline's depth, where 0 is allowed and means
            // unlimited.
            registry.Register(new ToolBuilder("trace", "Walk the dependency graph upstream/downstream from a named item.", Wrap(a => TraceHandler.Run(engine, a)))
                .AddParameter("model_path", "string", "Path to the model markup file.", true)
                .AddParameter("name", "string", "Exact name of the item to trace from.", true)
                .AddEnumParameter("direction", new[] { "upstream", "downstream", "both" }, "Direction to walk the dependency graph.", defaultValue: "upstream")
                .AddIntegerParameter("depth", "Number of levels to walk (ignored when ultimate is true).", defaultValue: 1, minimum: 1)
                .AddBooleanParameter("ultimate", "Use the transitive upstream closure (UltimatePrecedents) instead of a bounded walk.", defaultValue: false)
                .AddBooleanParameter("inputs_only", "With ultimate, keep only items whose kind contains 'input'.", defaultValue: false)
                .Build());

            // The overwrite default of false mirrors Args.OptionalBool(args, "overwrite", false)
            // in CompileHandler. With no output_path, "m.obx" compiles to "m.xlsx". An existing
            // output without overwrite returns a CompileFailed result instead of throwing.
            registry.Register(new ToolBuilder("compile", "Compile markup to an Excel workbook.", Wrap(a => CompileHandler.Run(engine, a)))
                .AddParameter("model_path", "string", "Path to the model markup file.", true)
                .AddParameter("output_path", "string", "Output workbook path; defaults alongside the model and never overwrites the model file.")
                .AddBooleanParameter("overwrite", "Overwrite an existing output workbook.", defaultValue: false)
                .Build());

            // The tolerance default of 1e-6 is advertised as a JSON number. This tool and
            // get_values mark only model_path as required, while workbook_path is optional.
            registry.Register(new ToolBuilder("run_checks", "Compile (or reuse a workbook) and read back every check/alert item, plus named extras.", Wrap(a => RunChecksHandler.Run(engine, a)))
                .AddParameter("model_path", "string", "Path to the model markup file.", true)
                .AddParameter("workbook_path", "string", "Freshness hint only; values are always read from a capture of the current model.")
                .AddNumberParameter("tolerance", "Absolute tolerance for check pass/fail.", defaultValue: 1e-6)
                .AddArrayParameter("extra_names", "string", "Additional named items to report values for.")
                .Build());

            // names is passed as required, so AddArrayParameter adds it to the schema's required
            // list alongside model_path.
            registry.Register(new ToolBuilder("get_values", "Read computed series for named items.", Wrap(a => GetValuesHandler.Run(engine, a)))
                .AddParameter("model_path", "string", "Path to the model markup file.", true)
                .AddParameter("workbook_path", "string", "Freshness hint only; values are always read from a capture of the current model.")
                .AddArrayParameter("names", "string", "Item names to read values for.", true)
                .AddParameter("periods", "string", "'all' or an 'N:M' period range (1-based, inclusive); default all.")
                .AddArrayParameter("elements", "string", "Array-element selector for dimensioned items.")
                .Build());

            // This tool takes two required paths, model_path_a and model_path_b, instead of the
            // single model_path the other engine tools use.
            registry.Register(new ToolBuilder("diff", "Compare two model versions, item by item and report by report.", Wrap(a => DiffHandler.Run(engine, a)))
                .AddParameter("model_path_a", "string", "Path to the first (baseline) model markup file.", true)
                .AddParameter("model_path_b", "string", "Path to the second (comparison) model markup file.", true)
                .AddParameter("section", "string", "Optional section path to scope the comparison.")
                .AddBooleanParameter("include_values", "Also compile both versions and diff check/alert values, plus any value_names.", defaultValue: false)
                .AddArrayParameter("value_names", "string", "With include_values, additional item names to compare beyond the checks and alerts.")
                .AddNumberParameter("tolerance", "With include_values, absolute tolerance below which a value counts as unchanged.", defaultValue: 1e-6)
                .Build());

            // The library tools close over config rather than engine. metadata goes through the
            // generic AddParameter with type "object" because the builder has no dedicated object
            // helper.
            registry.Register(new ToolBuilder("library_add", "Add an example (explanation, review, or edit) to the file-based library.", Wrap(a => LibraryHandler.RunAdd(config, a)))
                .AddEnumParameter("category", new[] { "explanations", "reviews", "edits" }, "Library category.", true)
                .AddParameter("title", "string", "Title of the library entry.", true)
                .AddArrayParameter("files", "string", "Paths to files to copy into the library entry.", true)
                .AddParameter("metadata", "object", "Optional metadata to store alongside the entry.")
                .Build());

            // category uses the same three enum values as library_add but is optional here, while
            // query is the only required field.
            registry.Register(new ToolBuilder("library_search", "Search the file-based library by category and keyword.", Wrap(a => LibraryHandler.RunSearch(config, a)))
                .AddEnumParameter("category", new[] { "explanations", "reviews", "edits" }, "Library category to restrict the search to.")
                .AddParameter("query", "string", "Keyword to match against titles and metadata.", true)
                .Build());

            // Without a bridge, open_in_openbox is missing from both the metadata array and
            // GetByName, so calls to it find no tool.
            if (liveBridge != null)
            {
                // scope and model_path are both left out of the required list because a required
                // list cannot express "exactly one of". The handler has to enforce that rule.
                registry.Register(new ToolBuilder("open_in_openbox", "Push a model into the user's live Openbox (Excel add-in) session so they can see the tree diagram and spreadsheet preview. May wait for the user to answer a confirmation dialog.", Wrap(a => OpenInOpenboxHandler.Run(liveBridge, a)))
                    .AddParameter("scope", "string", "OBX markup text to push; provide exactly one of scope/model_path.")
                    .AddParameter("model_path", "string", "Path to a model markup file; provide exactly one of scope/model_path.")
                    .AddBooleanParameter("replace", "Replace the current model instead of merging into it.", defaultValue: true)
                    .AddBooleanParameter("preview", "Also render the spreadsheet preview pane.", defaultValue: true)
                    .Build());
            }

            // The caller gets the only reference to this registry, and nothing here keeps or
            // shares it.
            return registry;
        }

        // Wraps a handler so any engine or unexpected failure becomes a structured error result; argument errors propagate.
        private static Func<JObject, ToolResult> Wrap(Func<JObject, ToolResult> handler)
        {
            // The returned closure runs per call, so exceptions appear when the tool executes,
            // never while Build registers it.
            return args =>
            {
                try
                {
                    // The handler's own argument checks, such as Args.RequiredString on a missing
                    // model_path, throw from inside this call.
                    return handler(args);
                }
                catch (OpenboxEngineException ex)
                {
                    // ErrorEnvelope.From derives the wire code and message from the engine
                    // exception, so an engine failure reaches the client as a structured error
                    // with IsError set.
                    return ToolResult.Error(ex);
                }
                catch (ToolArgumentException)
                {
                    // This clause must stay ahead of catch (Exception), which the compiler also
                    // requires. Without it, an argument error would become an Internal error
                    // result instead of reaching the caller of Tool.Execute.
                    throw;
                }
                catch (Exception ex)
                {
                    // Only the exception message is kept, and the stack trace and exception type
                    // are dropped. Any failure other than the two cases above is reported as
                    // ErrorCode.Internal.
                    return ToolResult.Error(ErrorCode.Internal, ex.Message);
                }
            };
        }
    }
}
