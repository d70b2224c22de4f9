/*
 * Holds one language label: Key and DefaultLabel stay fixed after construction, while Label starts
 * as DefaultLabel and can be overwritten.
 */
using PWUtil5;

namespace PWDO_FDT.Classes.Helpers
{
    /// <summary>
    /// language label
    /// </summary>
    internal class clsLabel
    {
        public readonly string Key;
        public readonly string DefaultLabel;

        private string m_Label;

        public clsLabel(string key, string defaultlabel)
        {
            this.Key = key;
            this.DefaultLabel = defaultlabel;
            this.m_Label = defaultlabel;
        }

        public string Label
        {
            get
            {
                return this.m_Label;
            }
            set
            {
                this.m_Label = value;
            }
        }
    }
}
