/*
 * Holds a dataset format's id, description and FullSupport flag, each fixed at construction and
 * exposed through get-only properties.
 */
namespace PWID.Classes
{
    public class QuaneVelDatasetFormat
    {
        public string Id { get; }
        public string Description { get; }
        public bool FullSupport { get; }

        public QuaneVelDatasetFormat(string id, string description, bool fullsupport)
        {
            Id = id;
            Description = description;
            FullSupport = fullsupport;
        }
    }
}
