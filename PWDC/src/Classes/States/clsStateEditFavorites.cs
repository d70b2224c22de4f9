/*
 * The modal edit mode of the favorites list, where the user selects saved templates and either
 * deletes them after a confirmation or exports them into a package file, then returns to the
 * Favorites state. Every template item's SelectedChanged event feeds one handler, which turns
 * Delete and Export on while at least one item is selected; the select-all command drives the same
 * event. Both finishing paths run the cancel action's command, so leaving always goes through the
 * same switch back to Favorites.
 */
using System;
using System.Collections.Generic;
using System.Windows.Input;
using Ionic.Zip;
using PWDC.Classes.Actions;
using PWDC.Classes.Data;
using PWDC.Classes.Data.DataFile;
using PWDC.Classes.ViewModel;
using PWDC.Controls.States;
using PWDC.Interfaces;

namespace PWDC.Classes.States
{
  internal class clsStateEditFavorites : clsState
  {
    private clsAction m_ActionCancel;
    private clsAction m_ActionDelete;
    private clsAction m_ActionExport;

    private ICommand m_CommandSelectAll;
    private List<clsDataFileTemplateViewModel> m_TemplateList;


    public clsStateEditFavorites(clsStateMachine statemachine)
      : base(enumState.EditFavorites, statemachine)
    {
      //Nothing to stack
      StackState = false;

      //Dialogs only
      Modal = true;

      //And cancel button
      m_ActionDelete = new clsAction(statemachine, "btDelete", "Delete", null, Delete_Click);
      // Delete and Export start disabled because no item is selected yet;
      // TemplateItem_SelectedChanged enables them.
      m_ActionDelete.EnabledFlag = false;
      AddAction(m_ActionDelete);

      m_ActionExport = new clsAction(statemachine, "btExport", "Export", null, Export_Click);
      m_ActionExport.EnabledFlag = false;
      AddAction(m_ActionExport);

      m_ActionCancel = new clsAction(statemachine, "btCancel", "Cancel", null, () => { statemachine.SetState(enumState.Favorites); });
      m_ActionCancel.CancelFlag = true;
      AddAction(m_ActionCancel);

      //Create template file list
      m_TemplateList = clsDataFileTemplateViewModel.FactoryGetList(StateMachine, true);
      foreach (clsDataFileTemplateViewModel in_Item in m_TemplateList)
      {
        in_Item.SelectedChanged += TemplateItem_SelectedChanged;
      }

      //Create command object
      m_CommandSelectAll = new clsCommand(SelectAll_Click);
    }


    public ICommand CommandSelectAll
    {
      get { return m_CommandSelectAll; }
    }

    public Boolean Editable
    {
      get { return true; }
    }

    public List<clsDataFileTemplateViewModel> TemplateList
    {
      get { return m_TemplateList; }
    }

    public override Type UIType
    {
      get { return typeof(ctrlStateWpfEditFavorites); }
    }

    /// <summary>
    /// The whole list is rescanned on every change and the scan stops at the first selected item,
    /// so both buttons reflect the list as a whole rather than only the item that raised the event.
    /// </summary>
    private void TemplateItem_SelectedChanged(Object sender, EventArgs e)
    {
      Boolean selected;
      selected = false;

      foreach (clsDataFileTemplateViewModel f_template in m_TemplateList)
      {
        if (f_template.Selected == true)
        {
          selected = true;
          break;
        }
      }

      m_ActionDelete.EnabledFlag = selected;
      m_ActionExport.EnabledFlag = selected;
    }

    /// <summary>
    /// Select all items
    /// </summary>
    private void SelectAll_Click()
    {
      foreach (clsDataFileTemplateViewModel in_Item in m_TemplateList)
      {
        in_Item.Selected = true;
      }
    }

    private void Delete_Click()
    {
      // The yes branch gathers the Favorite of each selected item and deletes them all in one
      // MyScanDelete call, which is skipped when nothing is selected. Both yes and no end by
      // returning to Favorites through the cancel command.
      Action action_yes = () =>
      {
        List<clsDataFileTemplate> deleteList = new List<clsDataFileTemplate>();

        foreach (clsDataFileTemplateViewModel in_Item in m_TemplateList)
        {
          if (in_Item.Selected == true)
          {
            deleteList.Add(in_Item.Favorite);
          }
        }

        if (deleteList.Count > 0)
        {
          Model.MyScanDelete(deleteList);
        }
        m_ActionCancel.Command.Execute(null);
      };

      Action action_no = () =>
      {
        m_ActionCancel.Command.Execute(null);
      };

      StateMachine.MainUi.MessageBox(Addin.GetText(enumTextItem.MsgDeleteFavorites), enumMsgBoxButtons.YesNoCancel, new Action[] { action_yes, action_no } );
    }

    private void Export_Click()
    {
      String filename = "";

      using (System.Windows.Forms.SaveFileDialog saveFileDialog = new System.Windows.Forms.SaveFileDialog())
      {
        saveFileDialog.Filter = "DC Package|*.pwdcpck";
        saveFileDialog.FilterIndex = 0;
        saveFileDialog.DefaultExt = "pwdcpck";
        saveFileDialog.OverwritePrompt = true;
        saveFileDialog.SupportMultiDottedExtensions = true;

        if (StateMachine.MainUi.ShowDialog(saveFileDialog) == System.Windows.Forms.DialogResult.OK)
        {
          filename = saveFileDialog.FileName;
        }
      }

      // An empty filename means the dialog was not confirmed, so nothing is written.
      if (filename != "")
      {
        try
        {
          ZipFile zip = new ZipFile();
          zip.UseZip64WhenSaving = Zip64Option.AsNecessary;
          zip.ZipErrorAction = ZipErrorAction.Skip;
          zip.ParallelDeflateThreshold = 0;
          // Entry names are always encoded as UTF-8, and the import state reads packages with the
          // same setting.
          zip.AlternateEncoding = System.Text.Encoding.GetEncoding("UTF-8");
          zip.AlternateEncodingUsage = ZipOption.Always;

          // Each selected favorite adds two files, its data file and its template file. Both go to
          // the archive root because the directory path is empty, and the import state lists these
          // files back from the package.
          foreach (clsDataFileTemplateViewModel in_Item in m_TemplateList)
          {
            if (in_Item.Selected == true)
            {
              zip.AddFile(in_Item.Favorite.Filename, "");
              zip.AddFile(in_Item.Favorite.TemplateFile, "");
            }
          }
          zip.Save(filename);
          m_ActionCancel.Command.Execute(null);
        }
        catch(Exception ex)
        {
          // On failure the cancel command is skipped and only the exception message is reported.
          StateMachine.SetStateError(false, "Export", ex.Message);
        }
      }
    }
  }
}
