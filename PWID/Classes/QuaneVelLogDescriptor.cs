/*
 * Carries one log entry: source and destination descriptors, a QuaneVelEnumLogTyp category and the
 * description text, each stored unchanged by the constructor in get-only properties.
 */
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.Classes
{
    public class QuaneVelLogDescriptor
    {
        public IQuaneVelDescriptor Source { get; }
        public IQuaneVelDescriptor Destination { get; }
        public QuaneVelEnumLogTyp Typ { get; }
        public string Description { get; }

        public QuaneVelLogDescriptor(IQuaneVelDescriptor source, IQuaneVelDescriptor destination, QuaneVelEnumLogTyp typ, string description)
        {
            Source = source;
            Destination = destination;
            Typ = typ;
            Description = description;
        }
    }
}
