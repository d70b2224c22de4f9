/*
 * Declares the callback type for requesting a user interface of a given type.
 */
using System.Runtime.CompilerServices;
using PWID;
using PWID.Interfaces;

namespace PWTopologyScan
{
    public delegate void DelegateOnUIRequest(object source, IQuaneVelDescriptor uisource, PWID.Enumerations.QuaneVelEnumUserinterfaceType typ, string typinfo);
}
