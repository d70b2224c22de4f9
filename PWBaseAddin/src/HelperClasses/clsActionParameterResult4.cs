/*
 * Carries four typed, read-only arguments alongside the async result and invoke id of its base
 * class, so a single object can pass through a WaitCallback and be cast back inside the action.
 */
using System;
using PWID.Interfaces;
using PWID.Enumerations;

namespace PWBaseAddin.HelperClasses
{
  internal class clsActionParameterResult4<TResult1,TResult2,TResult3,TResult4>:clsActionParameter
  {
    public readonly TResult1 Result1;
    public readonly TResult2 Result2;
    public readonly TResult3 Result3;
    public readonly TResult4 Result4;

    public clsActionParameterResult4(IAsyncResult asyncresult, string invokeid, TResult1 result1, TResult2 result2, TResult3 result3, TResult4 result4) : base(asyncresult, invokeid)
    {
      Result1 = result1;
      Result2 = result2;
      Result3 = result3;
      Result4 = result4;
    }
  }
}
