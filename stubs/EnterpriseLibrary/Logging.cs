// Stand-in for Enterprise Library Logging (not served by NuGet here): only the members that
// 011's Tracing and 002's SPELogger call. A writer is built from the application configuration's
// <loggingConfiguration> section (declared with LoggingSettings as its handler):
//   <loggingConfiguration tracingEnabled="true">
//     <listeners><add name="File" fileName="trace.log"/></listeners>
//     <categorySources><add name="General" switchValue="All"><listeners><add name="File"/></listeners></add></categorySources>
//   </loggingConfiguration>
// and appends each entry that its category's level lets through, as one line, to the listeners' files.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Xml;
using Microsoft.Practices.EnterpriseLibrary.Common.Configuration;

namespace Microsoft.Practices.EnterpriseLibrary.Common.Configuration
{
    public interface IConfigurationSource
    {
        /// <summary>
        /// Returns the raw section element that the LoggingSettings handler hands back, whereas
        /// Enterprise Library's configuration source returns a ConfigurationSection object.
        /// </summary>
        XmlNode GetSection(string sectionName);
        event EventHandler<ConfigurationSourceChangedEventArgs> SourceChanged;
    }

    public class ConfigurationSourceChangedEventArgs : EventArgs
    {
        public ConfigurationSourceChangedEventArgs(IConfigurationSource source, ICollection<string> changedSectionNames)
        {
            ConfigurationSource = source;
            ChangedSectionNames = changedSectionNames;
        }
        public IConfigurationSource ConfigurationSource { get; }
        public ICollection<string> ChangedSectionNames { get; }
    }

    /// <summary>The application configuration file as a configuration source.</summary>
    public class SystemConfigurationSource : IConfigurationSource
    {
        public XmlNode GetSection(string sectionName)
        {
            return ConfigurationManager.GetSection(sectionName) as XmlNode;
        }
        public event EventHandler<ConfigurationSourceChangedEventArgs> SourceChanged;

        /// <summary>Re-reads a section and tells the listeners.</summary>
        public void Refresh(string sectionName)
        {
            ConfigurationManager.RefreshSection(sectionName);
            SourceChanged?.Invoke(this, new ConfigurationSourceChangedEventArgs(this, new[] { sectionName }));
        }
    }

    public static class ConfigurationSourceFactory
    {
        public static IConfigurationSource Create() => new SystemConfigurationSource();
    }
}

namespace Microsoft.Practices.EnterpriseLibrary.Logging.Configuration
{
    /// <summary>Section handler that hands the raw loggingConfiguration element on.</summary>
    public class LoggingSettings : IConfigurationSectionHandler
    {
        public object Create(object parent, object configContext, XmlNode section) => section;
    }
}

namespace Microsoft.Practices.EnterpriseLibrary.Logging
{
    public class LogEntry
    {
        public LogEntry(object message, string category, int priority, int eventId, TraceEventType severity, string title, IDictionary<string, object> properties)
        {
            Message = message is Exception ex ? ex.ToString() : Convert.ToString(message);
            Categories = new List<string> { category };
            Priority = priority;
            EventId = eventId;
            Severity = severity;
            Title = title;
            ExtendedProperties = properties ?? new Dictionary<string, object>();
            TimeStamp = DateTime.UtcNow;
        }
        public string Message { get; set; }
        public ICollection<string> Categories { get; }
        public int Priority { get; set; }
        public int EventId { get; set; }
        public TraceEventType Severity { get; set; }
        public string Title { get; set; }
        public DateTime TimeStamp { get; set; }
        public IDictionary<string, object> ExtendedProperties { get; }

        /// <summary>
        /// Renders one pipe-separated line, whereas Enterprise Library's LogEntry.ToString renders
        /// the entry through its multi-line default text template.
        /// </summary>
        public override string ToString() =>
            $"{TimeStamp:yyyy-MM-dd HH:mm:ss.fff}|{Severity}|{string.Join(",", Categories)}|{Priority}|{EventId}|{Title}|{Message}";
    }

    /// <summary>A category: the level it lets through and the files it writes to.</summary>
    public class LogSource
    {
        public LogSource(string name, SourceLevels level, IEnumerable<string> files)
        {
            Name = name;
            Level = level;
            Files = new List<string>(files);
        }
        public string Name { get; }
        public SourceLevels Level { get; set; }
        public IList<string> Files { get; }
    }

    public class LoggingConfiguration
    {
        public bool IsTracingEnabled { get; set; } = true;
        public IDictionary<string, LogSource> TraceSources { get; } = new Dictionary<string, LogSource>(StringComparer.OrdinalIgnoreCase);
    }

    public class LogWriter : IDisposable
    {
        private readonly LoggingConfiguration mobjConfiguration;
        private static readonly object mobjLock = new object();

        public LogWriter(LoggingConfiguration configuration) { mobjConfiguration = configuration; }

        public bool IsTracingEnabled => mobjConfiguration.IsTracingEnabled;
        public IDictionary<string, LogSource> TraceSources => mobjConfiguration.TraceSources;

        public void Write(LogEntry entry)
        {
            // Here tracingEnabled="false" drops every entry, whereas in Enterprise Library that
            // switch only silences the Tracer and plain writes still go out.
            if (!IsTracingEnabled) return;
            foreach (var category in entry.Categories)
            {
                // A category with no configured source is skipped without a trace, whereas
                // Enterprise Library hands such entries to its unprocessed-category special
                // source.
                if (category == null || !TraceSources.TryGetValue(category, out var source)) continue;
                if (((int)source.Level & (int)entry.Severity) == 0) continue;
                lock (mobjLock)
                    foreach (var file in source.Files)
                        File.AppendAllText(file, entry + Environment.NewLine);
            }
        }

        /// <summary>
        /// There is nothing to release because each write opens and closes its files, whereas
        /// Enterprise Library's writer disposes its trace listeners here.
        /// </summary>
        public void Dispose() { }
    }

    public class LogWriterFactory
    {
        private readonly IConfigurationSource mobjSource;
        public LogWriterFactory(IConfigurationSource source) { mobjSource = source; }

        public LogWriter Create()
        {
            var config = new LoggingConfiguration();
            var section = mobjSource.GetSection("loggingConfiguration");
            if (section == null) return new LogWriter(config);
            config.IsTracingEnabled = section.Attributes?["tracingEnabled"]?.Value != "false";
            var files = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (XmlNode listener in section.SelectNodes("listeners/add"))
                files[listener.Attributes["name"].Value] = Environment.ExpandEnvironmentVariables(listener.Attributes["fileName"]?.Value ?? "trace.log");
            foreach (XmlNode category in section.SelectNodes("categorySources/add"))
            {
                var level = (SourceLevels)Enum.Parse(typeof(SourceLevels), category.Attributes["switchValue"]?.Value ?? "All", true);
                var targets = new List<string>();
                foreach (XmlNode reference in category.SelectNodes("listeners/add"))
                    if (files.TryGetValue(reference.Attributes["name"].Value, out var file)) targets.Add(file);
                config.TraceSources[category.Attributes["name"].Value] = new LogSource(category.Attributes["name"].Value, level, targets);
            }
            return new LogWriter(config);
        }
    }

    public static class Logger
    {
        private static LogWriter mobjWriter;

        public static LogWriter Writer => mobjWriter ?? (mobjWriter = new LogWriterFactory(ConfigurationSourceFactory.Create()).Create());

        public static void SetLogWriter(LogWriter writer, bool throwIfSet = true)
        {
            if (throwIfSet && mobjWriter != null) throw new InvalidOperationException("The log writer is already set.");
            mobjWriter = writer;
        }

        public static void Write(LogEntry entry) => Writer.Write(entry);

        public static void Write(object message, string category, int priority, int eventId, TraceEventType severity, string title, IDictionary<string, object> properties) =>
            Writer.Write(new LogEntry(message, category, priority, eventId, severity, title, properties));
    }
}
