/*
 * Request and result shapes for a live-session bridge. A caller fills a LiveSessionRequest with
 * OBX text and replace and preview flags, and Send returns connection state, an error and one
 * message per step.
 */
namespace BrateLix.Core.Abstractions
{
    public sealed class LiveSessionRequest
    {
        public string ObxText { get; set; }

        public bool Replace { get; set; }

        public bool RenderPreview { get; set; }
    }

    public sealed class LiveSessionResult
    {
        public bool Connected { get; set; }

        public string Error { get; set; }

        public string LoadMessage { get; set; }

        public string FocusMessage { get; set; }

        public string PreviewMessage { get; set; }

        public string IssuesMessage { get; set; }
    }

    public interface ILiveSessionBridge
    {
        LiveSessionResult Send(LiveSessionRequest request);
    }
}
