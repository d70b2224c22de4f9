/*
 * Action result args for a project save. They add the project name and a SaveAs flag, which tells
 * a save-as apart from a plain save.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventActionProjectSaveArgs : QuaneVelEventActionBaseArgs
    {
        public string Name { get; private set; }
        public bool SaveAs { get; private set; }

        public QuaneVelEventActionProjectSaveArgs(string invokeId, bool success, Exception exception, string name, bool saveAs) : base(invokeId, success, exception)
        {
            Name = name;
            SaveAs = saveAs;
        }
    }
}
