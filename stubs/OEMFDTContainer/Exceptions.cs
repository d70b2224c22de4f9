// Stands in for the OEMFDTContainer runtime: its exceptions (OEMFDTContainer.Runtime.Exceptions).
using System;

namespace OEMFDTContainer.Runtime.Exceptions
{
    public class RuntimeFrameException : Exception { public RuntimeFrameException(string message) : base(message) { } }
    public class DTMException : RuntimeFrameException { public DTMException(string message) : base(message) { } }
    public class DTMNotInstalledException : DTMException { public DTMNotInstalledException(string message) : base(message) { } }
    public class DTMLanguageNotSupportedException : DTMException { public DTMLanguageNotSupportedException(string message) : base(message) { } }
    public class DTMFunctionNotSupportedException : DTMException { public DTMFunctionNotSupportedException(string message) : base(message) { } }
    public class DTMOnlineRequestException : DTMException { public DTMOnlineRequestException(string message) : base(message) { } }
    public class DTMOfflineRequestException : DTMException { public DTMOfflineRequestException(string message) : base(message) { } }
}
