
/*
 * Read-only record pairing the Fdt12SemanticId and Fdt20SemanticId spellings of one semantic id
 * with an IdValuesFlag, an optional value and an optional pattern, all set once by the
 * constructor.
 */
namespace PWBaseAddin.TopologyScan.Classes
{
    class clsSemanticIdDescription
    {
        public readonly string Fdt12SemanticId;
        public readonly string Fdt20SemanticId;
        public readonly string Value;
        public readonly string RegExpr;
        public readonly bool IdValuesFlag;

        public clsSemanticIdDescription(string fdt12semanticid, string fdt20semanticid, bool idvaluesflag = false, string value = null, string regexpr = null)
        {
            Fdt12SemanticId = fdt12semanticid;
            Fdt20SemanticId = fdt20semanticid;
            Value = value;
            RegExpr = regexpr;
            IdValuesFlag = idvaluesflag;
        }
    }
}
