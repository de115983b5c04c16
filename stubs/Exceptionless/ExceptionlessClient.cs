// Stand-in for the Exceptionless error-reporting client. There is no Exceptionless server here:
// events are built and then dropped, nothing is sent anywhere. Settings and tags live in memory.
using System;
using System.Collections.Generic;
using Exceptionless.Logging;
using Exceptionless.Models;

namespace Exceptionless
{
    /// <summary>
    /// Builds error, log and session events and hands each one to SubmitEvent, which drops it.
    /// Unlike the real client, no event is queued or given the DefaultTags, and Settings change
    /// only when code here sets them.
    /// </summary>
    public class ExceptionlessClient
    {
        private static readonly ExceptionlessClient _default = new ExceptionlessClient();

        public static ExceptionlessClient Default { get { return _default; } }

        public ExceptionlessConfiguration Configuration { get; } = new ExceptionlessConfiguration();

        public EventBuilder CreateException(Exception exception)
        {
            return new EventBuilder(this, "error", exception.Message, exception);
        }

        public EventBuilder CreateLog(string message, LogLevel level)
        {
            return new EventBuilder(this, "log", message, null) { Level = level };
        }

        public void SubmitException(Exception exception)
        {
            CreateException(exception).Submit();
        }

        public void SubmitLog(string message, LogLevel level)
        {
            CreateLog(message, level).Submit();
        }

        /// <summary>Nothing is sent: the stand-in has no server to send to.</summary>
        internal void SubmitEvent(EventBuilder builder)
        {
        }
    }

    public static class ExceptionlessClientExtensions
    {
        public static void SubmitSessionStart(this ExceptionlessClient client)
        {
            new EventBuilder(client, "session", null, null).Submit();
        }

        public static void SubmitSessionEnd(this ExceptionlessClient client)
        {
            new EventBuilder(client, "sessionend", null, null).Submit();
        }
    }

    public static class ExceptionlessExtensions
    {
        public static EventBuilder ToExceptionless(this Exception exception)
        {
            return ExceptionlessClient.Default.CreateException(exception);
        }
    }

    public class ExceptionlessConfiguration
    {
        /// <summary>Server-side settings; with no server they stay as set locally.</summary>
        public SettingsDictionary Settings { get; } = new SettingsDictionary();

        public ISet<string> DefaultTags { get; } = new HashSet<string>();
    }

    public class EventBuilder
    {
        private readonly ExceptionlessClient _client;
        private readonly List<object> _data = new List<object>();

        internal EventBuilder(ExceptionlessClient client, string type, string message, Exception exception)
        {
            _client = client;
            Type = type;
            Message = message;
            Exception = exception;
        }

        public string Type { get; }
        public string Message { get; }
        public Exception Exception { get; }
        public LogLevel Level { get; internal set; }

        public EventBuilder AddObject(object data)
        {
            // The object is only kept in this list, whereas the real builder stores it in the
            // event's data for sending.
            _data.Add(data);
            return this;
        }

        public void Submit()
        {
            _client.SubmitEvent(this);
        }
    }
}

namespace Exceptionless.Models
{
    public class SettingsDictionary : Dictionary<string, string>
    {
        public SettingsDictionary() : base(StringComparer.OrdinalIgnoreCase) { }
    }
}

namespace Exceptionless.Logging
{
    public enum LogLevel
    {
        Trace,
        Debug,
        Info,
        Warn,
        Error,
        Fatal,
        Off
    }
}
