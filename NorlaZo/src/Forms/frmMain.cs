/*
 * Main dialog holding four file-association controls, one per extension, gathered in
 * m_FileAssignList. A version's column header is disabled and marked "(not installed)" when
 * clsQuaneVelInfo did not detect that version.
 */
using System.Collections.Generic;
using System.Windows.Forms;

using NorlaZo.Controls;
using NorlaZo.Classes;


namespace NorlaZo.Forms;

public partial class frmMain : Form
{
    List<ctrlFileAssignment> m_FileAssignList;

    public frmMain()
    {
        InitializeComponent();

        m_FileAssignList = new List<ctrlFileAssignment>();

        m_FileAssignList.Add(ctrlFileAssignTPW);
        m_FileAssignList.Add(ctrlFileAssignPW4);
        m_FileAssignList.Add(ctrlFileAssignTP5);
        m_FileAssignList.Add(ctrlFileAssignPW5);

        if (!clsQuaneVelInfo.PW4Installed)
        {
            lblPW4.Enabled = false;
            lblPW4.Text += "\n(not installed)";
        }
        if (!clsQuaneVelInfo.PW5Installed)
        {
            lblPW5.Enabled = false;
            lblPW5.Text += "\n(not installed)";
        }
    }
}
