using System;
using System.Collections.Generic;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Dto;
using Newtonsoft.Json.Linq;

namespace BrateLix.Core.Tools.Handlers
{
    /// <summary>
    /// One-shot visual hand-off to a running Openbox side-pane: load the scope
    /// into the live model, focus it, and render a preview graph, over the
    /// <see cref="ILiveSessionBridge"/> channel.
    /// <para>
    /// Degradation: an add-in that answers focus/preview with
    /// <c>"Unknown tool: ..."</c> is surfaced as a warning naming the tool and
    /// the fix rather than failing the call. A transport failure (no live
    /// session reachable) still fails the call outright.
    /// </para>
    /// </summary>
    public static class OpenInOpenboxHandler
    {
        /// <summary>Marker the add-in returns for a tool name it does not
        /// recognise.</summary>
        private const string UnknownToolMarker = "Unknown tool";
        /// <summary>
        /// Matched case-insensitively against the whole trimmed load message.
        /// </summary>
        private const string NoCurrentModelMessage = "There is no current model";
        /// <summary>
        /// The preview counts as rendered only when its message starts with this text, compared
        /// ordinally.
        /// </summary>
        private const string PreviewRenderedPrefix = "Preview rendered";

        public static ToolResult Run(IOpenboxEngine engine, ILiveSessionBridge bridge, JObject args)
        {
            string scope = Args.OptionalString(args, "scope", null);
            string modelPath = Args.OptionalString(args, "model_path", null);
            bool hasScope = !string.IsNullOrEmpty(scope);
            bool hasModelPath = !string.IsNullOrEmpty(modelPath);
            // Rejects both none and both; inline scope and a model file are mutually exclusive.
            if (hasScope == hasModelPath)
                throw new ToolArgumentException("Provide exactly one of: scope, model_path.");

            bool replace = Args.OptionalBool(args, "replace", true);
            bool renderPreview = Args.OptionalBool(args, "preview", true);

            var warnings = new List<string>();
            string obxText;
            if (hasModelPath)
            {
                // Markup warnings are kept and returned alongside any degradation warnings.
                ModelMarkup markup = engine.ReadMarkup(modelPath);
                obxText = markup.Text;
                if (markup.Warnings != null) warnings.AddRange(markup.Warnings);
            }
            else
            {
                // The scope is sent as OBX text as given, without checking it here.
                obxText = scope;
            }

            LiveSessionResult session = bridge.Send(new LiveSessionRequest
            {
                ObxText = obxText,
                Replace = replace,
                RenderPreview = renderPreview,
            });

            // Any bridge error fails the call even when Connected is true; only load, focus and
            // preview outcomes degrade.
            if (!session.Connected || session.Error != null)
                return ToolResult.Error(ErrorCode.ExcelUnavailable,
                    "No live Openbox session reachable: " + session.Error);

            // A failed load is an error, but focus and preview failures only ever produce
            // warnings.
            if (IsLoadFailure(session.LoadMessage))
                return ToolResult.Error(ErrorCode.Internal, session.LoadMessage);

            AddDegradationWarning(warnings, session.FocusMessage, "focus_tree");
            // The preview is checked only when it was requested, so an unrequested preview gives
            // no warning.
            if (renderPreview)
                AddDegradationWarning(warnings, session.PreviewMessage, "preview_model");

            bool previewRendered = renderPreview
                && session.PreviewMessage != null
                && session.PreviewMessage.StartsWith(PreviewRenderedPrefix, StringComparison.Ordinal);

            // Loaded is always true here, since every earlier failure has already returned.
            return ToolResult.Ok(new OpenInOpenboxResult
            {
                Warnings = warnings,
                Loaded = true,
                Replaced = replace,
                PreviewRendered = previewRendered,
                LoadMessage = session.LoadMessage,
                FocusMessage = session.FocusMessage,
                PreviewMessage = session.PreviewMessage,
                Issues = session.IssuesMessage,
            });
        }

        /// <summary>The load step failed if its outcome text starts with
        /// "Error" or is exactly "There is no current model".</summary>
        private static bool IsLoadFailure(string loadMessage)
        {
            // A missing load message counts as success.
            if (loadMessage == null) return false;
            string trimmed = loadMessage.Trim();
            if (trimmed.StartsWith("Error", StringComparison.OrdinalIgnoreCase)) return true;
            return string.Equals(trimmed, NoCurrentModelMessage,
                StringComparison.OrdinalIgnoreCase);
        }

        private static void AddDegradationWarning(List<string> warnings, string message, string toolName)
        {
            // The marker search is ordinal and case-sensitive; any other failure text passes
            // through only in the message fields.
            if (message != null && message.IndexOf(UnknownToolMarker, StringComparison.Ordinal) >= 0)
                warnings.Add("The running Openbox add-in build does not support '" + toolName
                    + "' — restart Excel with the updated add-in.");
        }
    }
}
