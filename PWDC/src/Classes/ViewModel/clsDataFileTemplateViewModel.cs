/*
 * Builds one selectable tile view model per data file template for the favorites screens. One
 * factory reads the model's scan list and, outside edit mode, puts the auto-save template first.
 * The other loads templates from a list of files and always creates editable items. Items in both
 * lists follow caption order. Each tile's command either toggles Selected, which raises
 * SelectedChanged, or, when not editable, resets the state machine to Start and tries to apply the
 * template, moving on to CommunicationParameter when that succeeds.
 */
using System;
using System.Collections.Generic;
using System.Windows.Input;
using PWDC.Classes.Data;
using PWDC.Classes.Data.DataFile;
using PWDC.Classes.States;

namespace PWDC.Classes.ViewModel
{
    internal class clsDataFileTemplateViewModel : clsViewModelBase
    {
        public event EventHandler SelectedChanged;

        private clsDataFileTemplate m_Favorite;
        private ICommand m_Command;
        private clsStateMachine m_StateMachine;
        private bool m_Selected;
        private bool m_Editable;

        public static List<clsDataFileTemplateViewModel> FactoryGetList(clsStateMachine statemachine, bool editable = false)
        {
            List<clsDataFileTemplateViewModel> favoritelist = new List<clsDataFileTemplateViewModel>();

            // The last-scan entry is added only in non-editable mode, and only when the
            // configuration enables it and an auto-save template exists. It is added ahead of the
            // sorted items, so it always comes first.
            if(!editable && statemachine.Configuration.ShowLastScan && statemachine.Model.AutoSaveTemplate != null){
                favoritelist.Add(new clsDataFileTemplateViewModel(statemachine.Model.AutoSaveTemplate, statemachine, editable));
            }
            
            // The running counter makes keys unique, so equal captions don't collide, while
            // sorting still follows the caption. For example, two "Tank" items become "Tank0000000000" and
            // "Tank0000000001".
            SortedList<string, clsDataFileTemplateViewModel> scanlist = new SortedList<string, clsDataFileTemplateViewModel>();
            int count = 0;
            foreach (clsDataFileBase dataitem in statemachine.Model.MyScanList)
            {
                scanlist.Add(dataitem.Caption + (count++).ToString("D10"), new clsDataFileTemplateViewModel((dataitem as clsDataFileTemplate), statemachine, editable));
            }
            // SortedList keeps its values ordered by key, so the items come out in caption order,
            // with duplicates kept in scan-list order.
            favoritelist.AddRange(scanlist.Values);

            return favoritelist;
        }

        //========================================
        // Factory List
        //----------------------------------------
        public static List<clsDataFileTemplateViewModel>  FactoryGetList(clsStateMachine statemachine, List<string> filelist)
        {
            List<clsDataFileTemplateViewModel> favoritelist = new List<clsDataFileTemplateViewModel>();

            SortedList<string, clsDataFileTemplateViewModel> scanlist = new SortedList<string, clsDataFileTemplateViewModel>();
            int count = 0;
            // Templates come from the given files through clsDCInfoList rather than from the scan
            // list, and no auto-save entry is added.
            var list = new clsDCInfoList<clsDataFileTemplate>(filelist,statemachine.Model);
            foreach (clsDataFileBase dataitem in list)
            {
                // Items are always created editable here, so clicking toggles selection instead of
                // starting a scan.
                scanlist.Add(dataitem.Caption + (count++).ToString("D10"), new clsDataFileTemplateViewModel((dataitem as clsDataFileTemplate), statemachine, true));
            }
            favoritelist.AddRange(scanlist.Values);

            return favoritelist;
        }

        //========================================
        // Konstructor 
        //----------------------------------------
        public clsDataFileTemplateViewModel(clsDataFileTemplate favorite, clsStateMachine statemachine,bool editable)
        {
            m_Favorite = favorite;
            m_StateMachine = statemachine;
            // The lambda captures this instance, so the command always acts on the tile that
            // created it.
            m_Command = new clsCommand(() => Button_Click());
            m_Editable = editable;
        }

        //========================================
        // Öffentliche Methoden und Eigenschaften
        //----------------------------------------

        public clsDataFileTemplate Favorite
        {
            get
            {
                return m_Favorite;
            }
        }

        public ICommand Command
        {
            get
            {
                return m_Command;
            }
        }

        public bool Selected
        {
            get
            {
                return m_Selected;
            }
            set
            {
                m_Selected = value;
                OnPropertyChanged("Selected");
                
                // Raised on every assignment, even when the value is unchanged, so listeners must
                // tolerate repeated notifications.
                if(SelectedChanged != null)
                    SelectedChanged(this, new EventArgs());
            }
        }

        //========================================
        // Button Click events
        //----------------------------------------
        private void Button_Click()
        {
            if (m_Editable)
            {
                this.Selected = !this.Selected;
                return;
            }

            // The machine is reset to Start before the template is applied. If MyScanSetTemplate
            // returns false, the machine stays at Start.
            m_StateMachine.SetState(enumState.Start);

            if(m_StateMachine.Model.MyScanSetTemplate(m_Favorite))
                m_StateMachine.SetState(enumState.CommunicationParameter);
        }
    }
}
