namespace BrateLix.Core.Abstractions
{
    /// <summary>What one send into Excel carries: the full .obx text and how to apply it.</summary>
    public sealed class LiveSessionRequest
    {
        public string ObxText { get; set; }
        /// <summary>
        /// Tells the Excel side how to apply ObxText; this class gives it no default beyond false.
        /// </summary>
        public bool Replace { get; set; }
        public bool RenderPreview { get; set; }
    }

    /// <summary>Sends a model into the live Excel session.</summary>
    public interface ILiveSessionBridge
    {
        LiveSessionResult Send(LiveSessionRequest request);
    }

    /// <summary>
    /// The outcome of one send: whether the session was reached, an error when it was not, and the messages
    /// reported from the Excel side.
    /// </summary>
    public sealed class LiveSessionResult
    {
        /// <summary>
        /// When false, Error carries the reason.
        /// </summary>
        public bool Connected { get; set; }
        public string Error { get; set; }
        /// <summary>
        /// Messages reported back from the Excel side.
        /// </summary>
        public string LoadMessage { get; set; }
        public string FocusMessage { get; set; }
        public string PreviewMessage { get; set; }
        public string IssuesMessage { get; set; }
    }
}
