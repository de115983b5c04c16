/*
 * Assembles the tool registry. For each tool, a ToolBuilder chain declares a name, a description
 * and a typed parameter schema, and binds a handler lambda. Each lambda captures the engine, the
 * config or the live bridge passed to Build. Every handler first goes through Wrap: engine
 * failures and unexpected exceptions come back as error results, while argument errors still
 * propagate. The schema only advertises parameters, whether they are required, and their defaults
 * and bounds. Each handler receives the argument object itself and reads it on its own.
 */
using Newtonsoft.Json.Linq;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Config;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// Builds the full Openbox toolset: the single API surface shared by the MCP server and the
    /// CLI. Each tool validates its own arguments and delegates to the shared
    /// <see cref="IOpenboxEngine"/> (and, where applicable, the <see cref="ILiveSessionBridge"/>
    /// for talking to a running Openbox).
    /// </summary>
    public static class OpenboxToolset
    {
        /// <summary>
        /// Shared text for every model_path parameter; diff, edit_model and open_in_openbox append
        /// to or prefix it, so a change here reaches all of them.
        /// </summary>
        private const string ModelPathDescription = "Path to the model: an OBX text markup file, or an Openbox project file (.obz/.obc).";

        /// <summary>
        /// Build the complete tool registry (validate, outline, get_items, trace, diff, compile, run_checks,
        /// get_values, export_markup, edit_model, library_add, library_search, and, when a live bridge
        /// is provided, open_in_openbox). Handler exceptions are converted into error results rather than thrown.
        /// </summary>
        public static ToolRegistry Build(IOpenboxEngine engine, ServerConfig config, ILiveSessionBridge liveBridge = null)
        {
            // A new registry is created on each call, so tools registered here are not shared
            // between separate Build calls.
            var registry = new ToolRegistry();

            // Every model tool from here through edit_model passes the same engine into its
            // handler. Only the two library tools bind to config instead, and open_in_openbox also
            // takes the bridge.
            registry.Register(new ToolBuilder(
                    "validate",
                    "Parse, reference-check, and lint a model file; never builds Excel.",
                    Wrap(args => Handlers.ValidateHandler.Run(engine, args)))
                .AddParameter("model_path", "string", ModelPathDescription, required: true)
                .AddArrayParameter("checks", "string", "Checks to run (syntax, references, units, equation_consistency, placeholders, unused, unmerged_balances, style); default all.", required: false)
                .AddParameter("section", "string", "Optional section path to scope the results.", required: false)
                .Build());

            // depth 0 is declared as unlimited and minimum 0 rules out negatives. detail offers
            // only names and summary, two of the three levels ItemProjector.Trim recognises.
            registry.Register(new ToolBuilder(
                    "outline",
                    "Return the model's sheet/section/item structure without reading the file into context.",
                    Wrap(args => Handlers.OutlineHandler.Run(engine, args)))
                .AddParameter("model_path", "string", ModelPathDescription, required: true)
                .AddParameter("section", "string", "Section path prefix to scope the outline.", required: false)
                .AddIntegerParameter("depth", "Depth of nested sections to include below the section filter; 0 or absent means unlimited.", required: false, defaultValue: 0, minimum: 0)
                .AddEnumParameter("detail", new[] { "names", "summary" }, "Level of item detail to include.", required: false, defaultValue: "names")
                .AddArrayParameter("kinds", "string", "Only include items whose kind intersects this list.", required: false)
                .Build());

            // The limit bounds come from Paging, so the advertised default of 200 and maximum of
            // 1000 are the same numbers Paging.Apply clamps to. offset's minimum of 0 matches
            // Paging turning a negative offset into 0.
            registry.Register(new ToolBuilder(
                    "get_items",
                    "Return full item DTOs for named items or a section.",
                    Wrap(args => Handlers.GetItemsHandler.Run(engine, args)))
                .AddParameter("model_path", "string", ModelPathDescription, required: true)
                .AddArrayParameter("names", "string", "Exact item names to fetch; takes precedence over section.", required: false)
                .AddParameter("section", "string", "Section path to fetch all items from; ignored when names is given.", required: false)
                .AddEnumParameter("detail", new[] { "names", "summary", "full" }, "Level of item detail to include.", required: false, defaultValue: "full")
                .AddIntegerParameter("limit", "Maximum number of items to return.", required: false, defaultValue: Paging.DefaultLimit, minimum: 1, maximum: Paging.MaxLimit)
                .AddIntegerParameter("offset", "Number of items to skip before paging.", required: false, defaultValue: 0, minimum: 0)
                .Build());

            // max_nodes takes its default and upper bound from TraceHandler's constants, so the
            // schema and that handler share one source for them. exclude_kinds has no enum, so any
            // kind string may be passed.
            registry.Register(new ToolBuilder(
                    "trace",
                    "Walk the dependency graph from a named item: every item it is calculated from, and theirs, back to the inputs (upstream), or every item that uses it, to the outputs (downstream). Text format gives one line per item with its neighbours, grouped by level, under a PRECEDENTS or DEPENDENTS banner. On large models pass exclude_kinds [flag, built_in_time, date, constant] to drop the time and flag items that fan out everywhere.",
                    Wrap(args => Handlers.TraceHandler.Run(engine, args)))
                .AddParameter("model_path", "string", ModelPathDescription, required: true)
                .AddParameter("name", "string", "Exact name of the item to trace from.", required: true)
                .AddEnumParameter("direction", new[] { "upstream", "downstream", "both" }, "upstream: what the item is calculated from. downstream: what uses it. both: the two walks, kept separate.", required: false, defaultValue: "upstream")
                .AddIntegerParameter("depth", "Levels to walk; 0 (default) walks until the inputs/outputs are reached or max_nodes is hit. Ignored when ultimate is true.", required: false, defaultValue: 0, minimum: 0)
                .AddBooleanParameter("ultimate", "Return only the end points of the walk: the inputs or terminal sources (upstream), or the terminal sinks (downstream).", required: false, defaultValue: false)
                .AddBooleanParameter("inputs_only", "With ultimate upstream, keep only items whose kind contains 'input'.", required: false, defaultValue: false)
                .AddEnumParameter("format", new[] { "json", "text" }, "text: one line per item with its neighbours, grouped by level; much smaller than json and easier to read. json: structured levels.", required: false, defaultValue: "json")
                .AddArrayParameter("exclude_kinds", "string", "Kinds to drop from the walk, e.g. flag, built_in_time, date, constant. Dropped items are neither listed nor expanded.", required: false)
                .AddIntegerParameter("max_nodes", "Cap on items returned per direction; the walk stops there, truncated is set and frontier names where to continue from.", required: false, defaultValue: Handlers.TraceHandler.DefaultMaxNodes, minimum: 1, maximum: Handlers.TraceHandler.MaxMaxNodes)
                .Build());

            // Only model_path is required. The default output location and the refusal to
            // overwrite the model belong to CompileHandler; this registration declares the
            // parameters and nothing more.
            registry.Register(new ToolBuilder(
                    "compile",
                    "Compile markup to an Excel workbook.",
                    Wrap(args => Handlers.CompileHandler.Run(engine, args)))
                .AddParameter("model_path", "string", ModelPathDescription, required: true)
                .AddParameter("output_path", "string", "Output workbook path; defaults alongside the model and never overwrites the model file.", required: false)
                .AddBooleanParameter("overwrite", "Overwrite an existing output workbook.", required: false, defaultValue: false)
                .Build());

            // run_checks and get_values carry the same workbook_path description text. diff later
            // reuses this 1e-6 tolerance default for its value comparison.
            registry.Register(new ToolBuilder(
                    "run_checks",
                    "Compile (or reuse a workbook) and read back every check/alert item, plus named extras.",
                    Wrap(args => Handlers.RunChecksHandler.Run(engine, args)))
                .AddParameter("model_path", "string", ModelPathDescription, required: true)
                .AddParameter("workbook_path", "string", "Freshness hint only; values are always read from a capture of the current model.", required: false)
                .AddNumberParameter("tolerance", "Absolute tolerance for check pass/fail.", required: false, defaultValue: 1e-6)
                .AddArrayParameter("extra_names", "string", "Additional named items to report values for.", required: false)
                .Build());

            // names is the only required array parameter here. periods is a plain string, so the
            // schema does not check the 'all' or 'N:M' form.
            registry.Register(new ToolBuilder(
                    "get_values",
                    "Read computed series for named items.",
                    Wrap(args => Handlers.GetValuesHandler.Run(engine, args)))
                .AddParameter("model_path", "string", ModelPathDescription, required: true)
                .AddParameter("workbook_path", "string", "Freshness hint only; values are always read from a capture of the current model.", required: false)
                .AddArrayParameter("names", "string", "Item names to read values for.", required: true)
                .AddParameter("periods", "string", "'all' or an 'N:M' period range (1-based, inclusive); default all.", required: false)
                .AddArrayParameter("elements", "string", "Array-element selector for dimensioned items.", required: false)
                .Build());

            // Both model paths are required, and each builds its description by putting its side
            // of the comparison ahead of the shared model_path text.
            registry.Register(new ToolBuilder(
                    "diff",
                    "Compare two model versions, item by item and report by report.",
                    Wrap(args => Handlers.DiffHandler.Run(engine, args)))
                .AddParameter("model_path_a", "string", "First (baseline) model. " + ModelPathDescription, required: true)
                .AddParameter("model_path_b", "string", "Second (comparison) model. " + ModelPathDescription, required: true)
                .AddParameter("section", "string", "Optional section path to scope the comparison.", required: false)
                .AddBooleanParameter("include_values", "Also compile both versions and diff check/alert values, plus any value_names.", required: false, defaultValue: false)
                .AddArrayParameter("value_names", "string", "With include_values, additional item names to compare beyond the checks and alerts.", required: false)
                .AddNumberParameter("tolerance", "With include_values, absolute tolerance below which a value counts as unchanged.", required: false, defaultValue: 1e-6)
                .Build());

            // Declares the same optional output_path and boolean overwrite pair as compile, both
            // defaulting to absent and false.
            registry.Register(new ToolBuilder(
                    "export_markup",
                    "The model as OBX text, written by Openbox's own writer (its 'copy model as text'), from a markup file or an Openbox project alike, so each item reads exactly as get_items' markup shows it. Returned inline, or written to output_path for a large model. A warning says what the text leaves out: for a project, things such as item comments, number formats and scenario names.",
                    Wrap(args => Handlers.ExportMarkupHandler.Run(engine, args)))
                .AddParameter("model_path", "string", ModelPathDescription, required: true)
                .AddParameter("output_path", "string", "Write the text to this file (.obx or .txt) instead of returning it; never the model file itself.", required: false)
                .AddBooleanParameter("overwrite", "Overwrite an existing output file.", required: false, defaultValue: false)
                .Build());

            // Every edit_model parameter is optional in the schema, including model_path, changes
            // and output_path. Rules such as needing output_path unless dry_run, or choosing
            // changes or changes_path, are stated only in the descriptions, and the schema cannot
            // reject a call that breaks them. rename and rename_sections are typed as JSON objects
            // mapping old names to new ones.
            registry.Register(new ToolBuilder(
                    "edit_model",
                    "Apply OBX change lines to a model, or build a new model from them, and save it. Each item line restates the item in full, in the section of the <s> line above it: its units (none clears them), dimensions (none removes them), formula or values (a value table is replaced, not merged) and, for an input, its constant flag. A new name adds an item; items not mentioned are left alone. Renames (applied first, so the lines use the new names) and deletions (applied last) are separate parameters: every formula follows a renamed item, and a deletion is refused while anything left still uses the item. A report block replaces the report of its title (or adds one); Time.Parameters lines change the timeline; a <d> line for an existing dimension changes its elements, keeping each element's values. Changes to a table's axes are refused for now. Saves only once the written file reads back as edited and the edit adds no critical validation error; returns the items it changed and any new problems. With no changes, converts the model to the output's format.",
                    Wrap(args => Handlers.EditModelHandler.Run(engine, args)))
                .AddParameter("model_path", "string", ModelPathDescription + " Omit to build a new model from the changes alone.", required: false)
                .AddParameter("changes", "string", "OBX change lines: <s> section lines followed by the item lines to add or restate.", required: false)
                .AddParameter("changes_path", "string", "A file of OBX change lines, instead of changes.", required: false)
                .AddParameter("rename", "object", "Items to rename, as {\"old name\": \"new name\"}. Applied before the change lines, which use the new names.", required: false)
                .AddArrayParameter("delete", "string", "Names of items to delete, after the change lines are applied. Refused while any formula left in the model uses one; also removes them from reports.", required: false)
                .AddParameter("rename_sections", "object", "Sections to rename, as {\"full.section.path\": \"new name for its last level\"}.", required: false)
                .AddArrayParameter("delete_sections", "string", "Full paths of sections to delete, with every item and section in them (each subject to the delete check).", required: false)
                .AddArrayParameter("delete_reports", "string", "Titles of reports to delete.", required: false)
                .AddParameter("output_path", "string", "Where to save; the extension picks the format: .obz or .obc for an Openbox project, .obx or .txt for OBX text. May be model_path itself (with overwrite). Required unless dry_run.", required: false)
                .AddBooleanParameter("overwrite", "Replace an existing output file; the file it replaces is kept beside it as <name>.bak.", required: false, defaultValue: false)
                .AddBooleanParameter("dry_run", "Apply, save to a scratch file, read back and validate, but leave the output alone.", required: false, defaultValue: false)
                .AddBooleanParameter("allow_new_errors", "Save even if the edit adds critical validation errors (they stop the model building).", required: false, defaultValue: false)
                .Build());

            // The two library tools bind to the server config instead of the engine, and both
            // offer the same three category values.
            registry.Register(new ToolBuilder(
                    "library_add",
                    "Add an example (explanation, review, or edit) to the file-based library.",
                    Wrap(args => Handlers.LibraryHandler.RunAdd(config, args)))
                .AddEnumParameter("category", new[] { "explanations", "reviews", "edits" }, "Library category.", required: true)
                .AddParameter("title", "string", "Title of the library entry.", required: true)
                .AddArrayParameter("files", "string", "Paths to files to copy into the library entry.", required: true)
                .AddParameter("metadata", "object", "Optional metadata to store alongside the entry.", required: false)
                .Build());

            // Here category is optional, unlike in library_add, while query is the one required
            // parameter.
            registry.Register(new ToolBuilder(
                    "library_search",
                    "Search the file-based library by category and keyword.",
                    Wrap(args => Handlers.LibraryHandler.RunSearch(config, args)))
                .AddEnumParameter("category", new[] { "explanations", "reviews", "edits" }, "Library category to restrict the search to.", required: false)
                .AddParameter("query", "string", "Keyword to match against titles and metadata.", required: true)
                .Build());

            // Without a live bridge, open_in_openbox is not registered at all, so its handler
            // never runs with a null bridge.
            if (liveBridge != null)
            {
                // scope and model_path are both optional in the schema, so the exactly-one rule
                // lives only in their descriptions. replace and preview both default to true.
                registry.Register(new ToolBuilder(
                        "open_in_openbox",
                        "Push a model into the user's live Openbox (Excel add-in) session so they can see the tree diagram and spreadsheet preview. May wait for the user to answer a confirmation dialog.",
                        Wrap(args => Handlers.OpenInOpenboxHandler.Run(engine, liveBridge, args)))
                    .AddParameter("scope", "string", "OBX markup text to push; provide exactly one of scope/model_path.", required: false)
                    .AddParameter("model_path", "string", ModelPathDescription + " Provide exactly one of scope/model_path.", required: false)
                    .AddBooleanParameter("replace", "Replace the current model instead of merging into it. If it has unsaved changes Openbox asks the user first; if they keep it, nothing is loaded. A merge only adds and overwrites by name: it never deletes, a rename arrives as a new item, and a report block is added as a second report with the same title.", required: false, defaultValue: true)
                    .AddBooleanParameter("preview", "Also render the spreadsheet preview pane.", required: false, defaultValue: true)
                    .Build());
            }

            return registry;
        }

        /// <summary>
        /// Wrap a handler so known engine/IO failures become error results rather than exceptions.
        /// Argument errors are deliberately rethrown so the registry can surface them as protocol errors.
        /// </summary>
        private static System.Func<JObject, ToolResult> Wrap(System.Func<JObject, ToolResult> handler)
        {
            // Returns a new delegate of the same signature, so the wrapped handler can be stored
            // as a Tool's Handler unchanged.
            return args =>
            {
                try
                {
                    // ToolArgumentException, which Args and ItemProjector throw, can come out of
                    // this call; the catches below sort every exception by type.
                    return handler(args);
                }
                catch (OpenboxEngineException ex)
                {
                    // Engine failures are handed to ToolResult.Error whole, while the catch-all
                    // below keeps only the message.
                    return ToolResult.Error(ex);
                }
                catch (ToolArgumentException)
                {
                    // Without this clause a ToolArgumentException would fall into the catch-all
                    // and come back as an Internal error result instead of reaching the registry.
                    // The bare throw keeps the original stack trace.
                    throw;
                }
                catch (System.Exception ex)
                {
                    // Anything else becomes an Internal error carrying only the exception message,
                    // so its type and stack trace are not returned to the caller.
                    return ToolResult.Error(BrateLix.Core.Abstractions.ErrorCode.Internal, ex.Message);
                }
            };
        }
    }
}
