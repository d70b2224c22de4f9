// Stand-in for DevExpress.XtraEditors.Repository (in-place cell editors), written from this program's callers.
using System;
using System.ComponentModel;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItem : Component
    {
        public string Name { get; set; }
        public bool AutoHeight { get; set; } = true;
    }

    // A check box cell editor; the grid raises EditValueChanged when the user toggles the box.
    public class RepositoryItemCheckEdit : RepositoryItem, ISupportInitialize
    {
        public event EventHandler EditValueChanged;

        internal void OnEditValueChanged() { EditValueChanged?.Invoke(this, EventArgs.Empty); }

        public void BeginInit() { }
        public void EndInit() { }
    }
}
