/*
 * Describes one document by label, help text, classification, LCID, file URL, MIME type, version
 * and parameters. The constructor stores all eight values unchanged in get-only properties; six of
 * them are strings, so swapping two string arguments still compiles without complaint.
 */
using PWID.Enumerations;

namespace PWID.Classes
{
    public class QuaneVelDocument
    {
        public string Label { get; }
        public string Help { get; }
        public QuaneVelEnumDocumentClassification Classification { get; }
        public long LCID { get; }
        public string FileUrl { get; }
        public string MimeType { get; }
        public string Version { get; }
        public string Parameters { get; }

        public QuaneVelDocument(string label, string help, QuaneVelEnumDocumentClassification classification, long lcid, string fileurl, string mimetype, string version, string parameters)
        {
            Label = label;
            Help = help;
            Classification = classification;
            LCID = lcid;
            FileUrl = fileurl;
            MimeType = mimetype;
            Version = version;
            Parameters = parameters;
        }
    }
}
