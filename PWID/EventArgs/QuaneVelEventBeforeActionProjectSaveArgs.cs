/*
 * Cancelable Before args for a project save that carry the name and the SaveAs flag.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventBeforeActionProjectSaveArgs : QuaneVelEventBeforeActionBaseArgs
    {
        public string Name { get; private set; }
        public bool SaveAs { get; private set; }

        public QuaneVelEventBeforeActionProjectSaveArgs(string invokeId, string name, bool saveAs) : base(invokeId)
        {
            Name = name;
            SaveAs = saveAs;
        }
    }
}
