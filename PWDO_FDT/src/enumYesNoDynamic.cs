/// <summary>
/// Three-way yes, no or dynamic choice, with NotSet for no value.
/// </summary>
public enum enumYesNoDynamic {
    Yes,
    No,
    Dynamic,
    NotSet
}
