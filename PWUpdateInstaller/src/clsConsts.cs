/*
 * Holds one constant identifier string, named for a single-instance mutex.
 */
namespace PWUpdateInstaller
{
    class clsConsts
    {
        public const string CSINGLEINSTANCEMUTEXID = "79A972E0-3905-46ED-AED8-168546FC83C2";
    }
}
