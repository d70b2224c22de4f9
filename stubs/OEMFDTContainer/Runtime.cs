// Stands in for the OEMFDTContainer runtime (RuntimeFactory, IRuntimeFrame, user information, log events):
// the FDT container that PWDO_FDT drives, written from PWDO_FDT's calls.
using System;
using System.Collections.Generic;
using System.Xml;
using OEMFDTContainer.Runtime.Callbacks;

namespace OEMFDTContainer.Runtime
{
    /// <summary>
    /// RuntimeFactory parses the configuration XML and copies the key and value of each
    /// appSettings/directorypaths/add element into a new RuntimeFrame. That frame keeps the
    /// environment, user and log listener given to Start, and it keeps only the project it last
    /// created or opened. DisposeRequest is passed on to that project and the reference is then
    /// dropped; OpenProject calls Load on the project and returns the started user as the only
    /// module.
    /// </summary>
    public enum UserRoleEnum { Administrator, Maintainer, Worker, Project, ProjectExtended, Service }
    public enum OperationPhaseEnum { Project }
    public enum DataAccessModeEnum { DatabaseOnly, DatabaseAndFileSystem }
    public enum DTMStateEnum { New, Offline, Connected, Online }
    public enum LogEventType { Info, Warning, Error }

    public class UserInformation
    {
        public string UserName { get; set; }
        public UserRoleEnum UserRole { get; set; }
        public OperationPhaseEnum OperationPhase { get; set; }
    }

    public class ProgressEventArgs : EventArgs
    {
        public ProgressEventArgs(int progress, string message) { Progress = progress; Message = message; }
        public int Progress { get; private set; }
        public string Message { get; private set; }
    }
    public delegate void ProgressEventHandler(object sender, ProgressEventArgs args);

    public class CommunicationError
    {
        public CommunicationError(string message) { Message = message; }
        public string Message { get; private set; }
    }

    public class LogEvent
    {
        public string Source { get; set; }
        public LogEventType Type { get; set; }
        public string Message { get; set; }
        public string DtmId { get; set; }
    }
    public class AuditTrailEvent
    {
        public string DtmId { get; set; }
        public string Entry { get; set; }
    }

    public interface ILogEventListener
    {
        void LogEvent(LogEvent eventData);
        void NotifyAuditTrail(AuditTrailEvent eventData);
    }

    public class RuntimeFrameEvents
    {
        public event ProgressEventHandler Progress;
        internal void OnProgress(object s, int p, string m) { Progress?.Invoke(s, new ProgressEventArgs(p, m)); }
    }

    public interface IRuntimeFrame
    {
        RuntimeFrameEvents Events { get; }
        void Start(IEnvironment environment, UserInformation user, ILogEventListener logListener);
        IDTMCatalog GetDTMCatalog(DataAccessModeEnum mode, IEnvironment environment);
        IFrameProject CreateProject(string name, IEnvironment environment, ILogEventListener logListener);
        IFrameProject OpenProject(string name, IEnvironment environment, DataAccessModeEnum mode, out UserInformation[] modules, ILogEventListener logListener);
        void RegisterPrivateInterface(Guid interfaceId);
        void DisposeRequest(bool force);
    }

    public static class RuntimeFactory
    {
        /// <summary>Creates the runtime from its configuration (an app.config document with appSettings/directorypaths).</summary>
        public static IRuntimeFrame CreateRuntimeFrame(string configuration)
        {
            var doc = new XmlDocument();
            doc.LoadXml(configuration);
            var frame = new RuntimeFrame();
            foreach (XmlElement e in doc.SelectNodes("/configuration/appSettings/directorypaths/add"))
                frame.Directories[e.GetAttribute("key")] = e.GetAttribute("value");
            return frame;
        }
    }

    internal class RuntimeFrame : IRuntimeFrame
    {
        internal readonly Dictionary<string, string> Directories = new Dictionary<string, string>();
        internal readonly List<Guid> PrivateInterfaces = new List<Guid>();
        internal IEnvironment Environment;
        internal UserInformation User;
        internal ILogEventListener Log;
        private FrameProject m_Project;
        public RuntimeFrameEvents Events { get; } = new RuntimeFrameEvents();

        public void Start(IEnvironment environment, UserInformation user, ILogEventListener logListener)
        {
            Environment = environment; User = user; Log = logListener;
            logListener?.LogEvent(new LogEvent { Source = "RuntimeFrame", Type = LogEventType.Info, Message = "started for " + user.UserName });
        }

        public IDTMCatalog GetDTMCatalog(DataAccessModeEnum mode, IEnvironment environment) { return Catalog = new DTMCatalog(environment); }
        internal DTMCatalog Catalog;

        public IFrameProject CreateProject(string name, IEnvironment environment, ILogEventListener logListener)
        {
            return m_Project = new FrameProject(this, name, environment, logListener);
        }

        public IFrameProject OpenProject(string name, IEnvironment environment, DataAccessModeEnum mode, out UserInformation[] modules, ILogEventListener logListener)
        {
            modules = new[] { User };
            m_Project = new FrameProject(this, name, environment, logListener);
            m_Project.Load();
            return m_Project;
        }

        public void RegisterPrivateInterface(Guid interfaceId) { PrivateInterfaces.Add(interfaceId); }

        public void DisposeRequest(bool force) { m_Project?.DisposeRequest(force); m_Project = null; }
    }
}
