/*
 * A modal import of a favorites package. Entering the state asks for a package file, extracts it
 * into the system temp folder and lists the templates it contains for selection. After a
 * confirmation, Import copies the selected data and template files into the model's template
 * folder under new names, gives each a caption the scan list does not use yet, and reloads that
 * list. InitializeState must run before the list, selection and import members are used, and
 * LeaveState deletes the extracted temp files.
 */
using System;
using System.Collections.Generic;
using System.Windows.Input;
using Ionic.Zip;
using PWDC.Classes.Actions;
using PWDC.Classes.Data;
using PWDC.Classes.Data.DataFile;
using PWDC.Classes.ValueConverter;
using PWDC.Classes.ViewModel;
using PWDC.Controls.States;
using PWDC.Interfaces;

namespace PWDC.Classes.States
{
  internal class clsStateImportFavorites : clsState
  {
    private clsAction m_ActionCancel;
    private clsAction m_ActionImport;

    private ICommand m_CommandSelectAll;
    /// <summary>
    /// Holds the full temp paths of every extracted entry so LeaveState can delete them; it is null
    /// before InitializeState and after leaving.
    /// </summary>
    private List<String> m_FileList;
    private String m_Filename = "";
    private List<clsDataFileTemplateViewModel> m_TemplateList;


    public clsStateImportFavorites(clsStateMachine statemachine)
      : base(enumState.ImportFavorites, statemachine)
    {
      //Nothing to stack (overwrite edit state)
      StackState = false;

      //Dialogs only
      Modal = true;

      //Add actions
      m_ActionImport = new clsAction(statemachine, "btImport", "Import", null, Import_Click);
      m_ActionImport.EnabledFlag = false;
      AddAction(m_ActionImport);

      m_ActionCancel = new clsAction(statemachine, "btCancel", "Cancel", null, () => { statemachine.SetState(enumState.Favorites); });
      m_ActionCancel.CancelFlag = true;
      AddAction(m_ActionCancel);

      //Create command object
      m_CommandSelectAll = new clsCommand(SelectAll_Click);
    }


    /// <summary>
    /// Returns true only when every selected item was copied and the scan list was reloaded. An
    /// exception stops the loop, leaves the files already copied in place, reports the message and
    /// returns false.
    /// </summary>
    private Boolean CopySelectedItems()
    {
      Boolean retVal;
      Int32 index;
      Boolean inUse;
      String caption;
      String name;
      
      retVal = false;

      try
      {
        foreach (clsDataFileTemplateViewModel in_Item in m_TemplateList)
        {
          //Check what's selected
          if (in_Item.Selected == true)
          {
            index = 0;

            // Finds the first free caption by appending a counter. For a favorite captioned Pump
            // with scan entries Pump and pump (1): index 0 gives Pump (taken), index 1 gives Pump
            // (1) (taken, because the compare ignores case), and index 2 gives Pump (2), which is
            // kept.
            do
            {
              caption = in_Item.Favorite.Caption + (index > 0 ? " (" + index.ToString() + ")" : "");
              inUse = false;

              foreach (clsDataFileBase in_Item2 in Model.MyScanList)
              {
                if (String.Compare(caption, in_Item2.Caption, true) == 0)
                {
                  inUse = true;
                  break;
                }
              }
              // The favorite is renamed and saved only when a suffix was needed, and this happens
              // before its file is copied below.
              if (inUse == false && index > 0)
              {
                in_Item.Favorite.Caption = caption;
                in_Item.Favorite.Save(null);
              }
              index++;
            }
            while (inUse == true);

            //Filename for copy
            name = System.IO.Path.Combine(Model.TemplatePath, Guid.NewGuid().ToString());

            //Copy files
            System.IO.File.Copy(in_Item.Favorite.Filename, name + ".pwdc");
            PWUtil5.clsFile.AllowAllAccess(name + ".pwdc");
            System.IO.File.Copy(in_Item.Favorite.TemplateFile, name + ".tp5");
            PWUtil5.clsFile.AllowAllAccess(name + ".tp5");
          }
        }

        Model.MyScanListReload();

        retVal = true;
      }
      catch (Exception ex)
      {
        StateMachine.SetStateError(false, "Import", ex.Message);
      }

      return retVal;
    }

    public override enumInitializeSuccess InitializeState()
    {
      enumInitializeSuccess retVal;
      ZipFile zip = null;
      String tempPath;

      retVal = enumInitializeSuccess.Failed;

      //Get package filename
      m_Filename = "";

      using (System.Windows.Forms.OpenFileDialog openFileDialog = new System.Windows.Forms.OpenFileDialog())
      {
        openFileDialog.Filter = "DC Package|*.pwdcpck";
        openFileDialog.FilterIndex = 0;
        openFileDialog.DefaultExt = "pwdcpck";
        openFileDialog.CheckFileExists = true;
        openFileDialog.Multiselect = false;
        openFileDialog.SupportMultiDottedExtensions = true;

        if (StateMachine.MainUi.ShowDialog(openFileDialog) == System.Windows.Forms.DialogResult.OK)
        {
          m_Filename = openFileDialog.FileName;
        }
      }

      // An empty name means the dialog was cancelled, so the state switches back to Favorites and
      // reports SuccessStateChanged instead of Failed.
      if (m_Filename == "")
      {
        //Cancelled
        StateMachine.SetState(enumState.Favorites);
        retVal = enumInitializeSuccess.SuccessStateChanged;
      }
      else
      {
        try
        {
          zip = new ZipFile(m_Filename);
          tempPath = System.IO.Path.GetTempPath();

          zip.UseZip64WhenSaving = Zip64Option.AsNecessary;
          zip.ZipErrorAction = ZipErrorAction.Skip;
          zip.ParallelDeflateThreshold = 0;
          zip.AlternateEncoding = System.Text.Encoding.GetEncoding("UTF-8");
          zip.AlternateEncodingUsage = ZipOption.Always;

          //Entries must stay inside the temp folder
          String basePath = System.IO.Path.GetFullPath(tempPath);
          // The trailing separator makes the prefix test stop at a folder boundary; without it, a
          // base of C:\Temp would also accept a target in C:\TempX.
          if (!basePath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()))
          {
            basePath += System.IO.Path.DirectorySeparatorChar;
          }

          // Every entry is checked before ExtractAll, so a single entry that resolves outside the
          // temp folder aborts the import with nothing extracted.
          foreach (ZipEntry entry in zip)
          {
            String targetPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(tempPath, entry.FileName));
            if (!targetPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase))
            {
              throw new InvalidOperationException("Invalid package entry: " + entry.FileName);
            }
          }

          zip.ExtractAll(tempPath, ExtractExistingFileAction.OverwriteSilently);

          //Build temp file list
          m_FileList = new List<string>();

          foreach (String fn_item in zip.EntryFileNames)
          {
            m_FileList.Add(System.IO.Path.Combine(tempPath, fn_item));
          }

          // FactoryGetList gets the full extracted paths, so the view models point at the temp
          // files that CopySelectedItems later copies from.
          m_TemplateList = clsDataFileTemplateViewModel.FactoryGetList(StateMachine, m_FileList);
          foreach (clsDataFileTemplateViewModel in_Item in m_TemplateList)
          {
            in_Item.SelectedChanged += TemplateItem_SelectedChanged;
          }

          retVal = enumInitializeSuccess.Success;
        }
        catch (Exception ex)
        {
          StateMachine.SetStateError(false, "Import", ex.Message);
          retVal = enumInitializeSuccess.SuccessStateChanged;
        }
        finally
        {
          if (zip != null)
          {
            zip.Dispose();
          }
        }
      }

      return retVal;
    }

    public override Boolean LeaveState()
    {
      base.LeaveState();

      //Remove temporary files
      if (m_FileList != null)
      {
        // Each delete is tried on its own and its failure is ignored, so one locked file does not
        // stop the rest. The list is then cleared, so a second call does nothing.
        foreach (String fn_item in m_FileList)
        {
          try
          {
            System.IO.File.Delete(fn_item);
          }
          catch
          {
          }
        }

        m_FileList = null;
      }

      //Done
      return true;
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

      // Same rule as in the edit state: Import is enabled while any item in the list is selected.
      m_ActionImport.EnabledFlag = selected;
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

    private void Import_Click()
    {
      Action action_yes = () =>
      {
        // The copy runs only if the user confirms, and the state returns to Favorites only when
        // every copy succeeded.
        if (CopySelectedItems() == true)
        {
          m_ActionCancel.Command.Execute(null);
        }
      };

      StateMachine.MainUi.MessageBox(Addin.GetText(enumTextItem.MsgImportFavorites), enumMsgBoxButtons.YesNoCancel, new Action[] { action_yes} );
    }
  }
}
