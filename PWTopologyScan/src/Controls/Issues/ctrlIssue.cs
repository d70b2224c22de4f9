/*
 * Declares the callback type raised when an issue UI is closed.
 */
using System;
using System.Windows.Forms;
using PWBaseAddin.TopologyScan.Classes;
using PWUtil5;
using PWUtil5.ButtonLibrary;

namespace PWTopologyScan.Controls.Issues
{
    public delegate void DelegateOnIssueUIClosed(Object source);
}
