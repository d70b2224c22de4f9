/*
 * A settings state that backs the language and representation choices and a command that rebuilds
 * the device catalogue. SetLanguage refills the representation texts in the current language.
 * Setting SelectedLanguage stores the choice in the configuration, passes it to the host program
 * as a parameter document, switches the main language and then calls StateMachine.SetLanguage.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using PWDC.Classes.General;
using PWDC.Classes.ViewModel;
using PWDC.Controls.States;
using PWDC.Interfaces;
using PWUtil.Language.Classes;

namespace PWDC.Classes.States
{
  internal class clsStateSettings : clsState
  {
    private ICommand m_CommandRefreshDeviceCatalogue;
    private Dictionary<Int32, String> m_RepresentationList;

    public clsStateSettings(clsStateMachine statemachine)
      : base(enumState.Settings, statemachine)
    {
      //Nothing to stack
      StackState = false;

      //Create command object
      m_CommandRefreshDeviceCatalogue = new clsCommand(RefreshDeviceCatalogue_Click);
    }


    public override void SetLanguage()
    {
      enumTextItem enmTextItem;
      String representationText;

      base.SetLanguage();

      // The dictionary is created once and refilled in place, keyed by each representation's
      // integer value, so a rebind sees the same instance.
      if (m_RepresentationList == null)
      {
        //Build list
        m_RepresentationList = new Dictionary<int, string>();
      }

      //Fill list
      foreach (enumRepresentation enmItem in Enum.GetValues(typeof(enumRepresentation)))
      {
        // Each member's text is looked up under the text item named Representation plus the member
        // name; when no such item exists, the member name itself is shown.
        enmTextItem = PWDC.Classes.General.clsToolFunctions.ParseEnum<enumTextItem>("Representation" + enmItem.ToString(), enumTextItem.None);
        representationText = "";

        if (enmTextItem == enumTextItem.None)
        {
          representationText = enmItem.ToString();
        }
        else
        {
          representationText = StateMachine.Addin.GetText(enmTextItem);
        }

        m_RepresentationList[(int)enmItem] = representationText;
      }

      OnPropertyChanged("RepresentationList");
      // SelectedRepresentation is raised too, so the selection is matched against the new texts.
      OnPropertyChanged("SelectedRepresentation");
    }

    public ICommand CommandRefreshDeviceCatalogue
    {
      get { return m_CommandRefreshDeviceCatalogue; }
    }

    public List<LanguageDescription> LanguageList
    {
      get
      {
        SortedList<String, LanguageDescription> languageListSorted;
        
        languageListSorted = new SortedList<String, LanguageDescription>();

        //Fill sorted list
        foreach (LanguageDescription li_Item in Addin.MainLanguage.LanguageList)
        {
          // Languages are sorted by Name. Two languages with the same Name would make
          // SortedList.Add throw ArgumentException.
          languageListSorted.Add(li_Item.Name, li_Item);
        }

        //Extract sorted list
        return languageListSorted.Values.ToList();
      }
    }

    public Dictionary<Int32, String> RepresentationList
    {
      get { return m_RepresentationList; }
    }

    public LanguageDescription SelectedLanguage
    {
      get { return Addin.MainLanguage.SelectedLanguage; }
      set
      {
        // A null value, or a language whose extension is already selected, changes nothing and
        // raises no notification.
        if (value != null && value.FileExtension != Addin.MainLanguage.SelectedExtension)
        {
          //Changed language item, retrieve data and save to configuration later
          StateMachine.Configuration.Language = value.FileExtension;

          //Set language in project parameters
          String szXML;

          szXML = "";
          szXML += "<?xml version=\"1.0\"?>" + Environment.NewLine;
          szXML += "<QuaneVel xmlns=\"x-schema:QuaneVelProgramParameterSchema.xml\">" + Environment.NewLine;
          szXML += "<Parameters>" + Environment.NewLine;
          szXML += "<Language language=\"" + value.FileExtension + "\"/>" + Environment.NewLine;
          szXML += "</Parameters>" + Environment.NewLine;
          szXML += "</QuaneVel>" + Environment.NewLine;

          // EndSetParameter is called only when BeginSetParameter returned a result, and it waits
          // for the parameter to be set before the language is switched.
          IAsyncResult async_result = Addin.UIKernel.ProgramParameter.BeginSetParameter(new Guid().ToString(), szXML, null, null);
          if (async_result != null)
          {
            Addin.UIKernel.ProgramParameter.EndSetParameter(async_result);
          }

          //Set language
          Addin.MainLanguage.SetLanguage(value.FileExtension);

          //Set language in view model
          StateMachine.SetLanguage();

          //Done
          OnPropertyChanged("SelectedLanguage");
        }
      }
    }

    public int SelectedRepresentation
    {
      get { return (int)StateMachine.Configuration.Representation; }
      set
      {
        // The view binds the integer key of RepresentationList. The value is cast back to the
        // enum, and only a real change is stored and signalled.
        if (value != (int)StateMachine.Configuration.Representation)
        {
          StateMachine.Configuration.Representation = (enumRepresentation)value;
          OnPropertyChanged("SelectedRepresentation");
        }
      }
    }

    public override Type UIType
    {
      get { return typeof(ctrlStateWpfSettings); }
    }

    private void RefreshDeviceCatalogue_Click()
    {
      Action action_yes = () => 
      { 
        StateMachine.SetState(enumState.RefreshDeviceCatalogue); 
      };

      // The refresh state is entered only after the user confirms with Yes.
      StateMachine.MainUi.MessageBox(Addin.GetText(enumTextItem.CreateDeviceCatalog), enumMsgBoxButtons.YesNo, new Action[] { action_yes } );
    }
  }
}
