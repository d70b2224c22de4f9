/*
 * Lifecycle states of an action, from initialized through active to three finished outcomes.
 */
namespace PWBaseAddin.BaseClasses
{
  public enum enumActionState
  {
    INITIALIZED = 0,
    ACTIVE = 5,
    DONESUCCESS = 10,
    DONECANCEL = 15,
    DONEERROR = 20
  }
}
