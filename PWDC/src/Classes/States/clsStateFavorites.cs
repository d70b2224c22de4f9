/*
 * A read-only favorites view that lists the saved templates and offers two commands, which switch
 * the state machine to the edit state or the import state. It is not stacked. Editable stays false
 * here, while the edit and import states report true.
 */
using System;
using System.Collections.Generic;
using System.Windows.Input;
using PWDC.Classes.ViewModel;
using PWDC.Controls.States;

namespace PWDC.Classes.States
{
  internal class clsStateFavorites : clsState
  {
    private List<clsDataFileTemplateViewModel> m_TemplateList;
    private ICommand m_CommandEdit;
    private ICommand m_CommandImport;


    public clsStateFavorites(clsStateMachine statemachine)
      : base(enumState.Favorites, statemachine)
    {
      //Nothing to stack
      StackState = false;

      //Create template file list
      m_TemplateList = clsDataFileTemplateViewModel.FactoryGetList(StateMachine, false);

      //Create command object
      m_CommandEdit = new clsCommand(Edit_Click);
      m_CommandImport = new clsCommand(Import_Click);
    }


    public Boolean Editable
    {
      get { return false; }
    }

    public ICommand CommandEdit
    {
      get { return m_CommandEdit; }
    }

    public ICommand CommandImport
    {
      get { return m_CommandImport; }
    }

    public List<clsDataFileTemplateViewModel> TemplateList
    {
      get { return m_TemplateList; }
    }

    public override Type UIType
    {
      get { return typeof(ctrlStateWpfFavorites); }
    }

    /// <summary>
    /// Edit button clicked
    /// </summary>
    private void Edit_Click()
    {
      StateMachine.SetState(enumState.EditFavorites);
    }

    /// <summary>
    /// Import button clicked
    /// </summary>
    private void Import_Click()
    {
      // The import state opens its file dialog during InitializeState, so this switch is what
      // starts the package selection.
      StateMachine.SetState(enumState.ImportFavorites);
    }
  }
}
