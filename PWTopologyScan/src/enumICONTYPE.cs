namespace PWTopologyScan
{
    /// <summary>
    /// Index into the semantic image lists (imgLstSemantic), in the order of enumSemanticMatch.
    /// </summary>
    public enum enumICONTYPE
    {
        INFO = 0
    }
}
