/*
 * Wraps one classification string, set by the constructor and read-only afterwards.
 */
namespace PWID.Classes
{
    public class QuaneVelClassification
    {
        public string Classification { get; }

        public QuaneVelClassification(string classification)
        {
            Classification = classification;
        }
    }
}
