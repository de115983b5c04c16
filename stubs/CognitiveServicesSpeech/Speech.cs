// Stand-in for Azure's speech service client (Microsoft.CognitiveServices.Speech), which no registry
// serves and which sends the microphone's sound to Azure: a plain stand-in with only the members that
// Amy's AITest calls. Recognition starts and stops, but no speech is heard or sent anywhere, so no
// Recognizing/Recognized event is raised.
using System;
using System.Threading.Tasks;

namespace Microsoft.CognitiveServices.Speech
{
    public class SpeechConfig
    {
        public string SubscriptionKey { get; private set; }
        public string Region { get; private set; }

        public static SpeechConfig FromSubscription(string subscriptionKey, string region)
        {
            return new SpeechConfig { SubscriptionKey = subscriptionKey, Region = region };
        }
    }

    public enum ResultReason { NoMatch = 0, RecognizingSpeech = 2, RecognizedSpeech = 3 }

    public class SpeechRecognitionResult
    {
        public ResultReason Reason { get; internal set; }
        public string Text { get; internal set; }
    }

    public class SpeechRecognitionEventArgs : EventArgs
    {
        public SpeechRecognitionResult Result { get; internal set; }
    }

    public class SpeechRecognizer : IDisposable
    {
        public SpeechRecognizer(SpeechConfig speechConfig)
        {
            Config = speechConfig ?? throw new ArgumentNullException(nameof(speechConfig));
        }

        public SpeechConfig Config { get; }
        public bool IsRecognizing { get; private set; }

        public event EventHandler<SpeechRecognitionEventArgs> Recognizing;
        public event EventHandler<SpeechRecognitionEventArgs> Recognized;

        public Task StartContinuousRecognitionAsync()
        {
            IsRecognizing = true;
            return Task.FromResult(0);
        }

        public Task StopContinuousRecognitionAsync()
        {
            IsRecognizing = false;
            return Task.FromResult(0);
        }

        public void Dispose() => IsRecognizing = false;
    }
}
