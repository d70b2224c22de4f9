/*
 * A dashboard state that exposes the favorites template list and the name and icon of the device
 * selected in the model to its WPF view. It is not stacked. The device properties are read from
 * the model on every get and return an empty string and null when no device is selected.
 */
using System;
using System.Collections.Generic;
using System.Windows.Media;
using PWDC.Classes.Data;
using PWDC.Classes.Data.DataFile;
using PWDC.Classes.Extensions;
using PWDC.Classes.ViewModel;
using PWDC.Controls.States;

namespace PWDC.Classes.States
{
  internal class clsStateDashboard : clsState
  {
    private List<clsDataFileTemplateViewModel> m_TemplateList;


    public clsStateDashboard(clsStateMachine statemachine)
      : base(enumState.Dashboard, statemachine)
    {
      //Nothing to stack
      StackState = false;
    }


    public List<clsDataFileTemplateViewModel> TemplateList
    {
      get { return m_TemplateList; }
      set
      {
        m_TemplateList = value;
        // The change is raised so a view bound to TemplateList picks up a replaced list; changes
        // inside the same list are not signalled here.
        OnPropertyChanged("TemplateList");
      }
    }

    public String ActiveDeviceCaption
    {
      get
      {
        String retVal;
        retVal = "";

        if (Model.SelectedDeviceNode != null)
        {
          retVal = Model.SelectedDeviceNode.CatalogueObject.Name;
        }

        return retVal;
      }
    }

    
    public ImageSource ActiveDeviceIcon
    {
      get
      {
        ImageSource retVal;
        retVal = null;

        if (Model.SelectedDeviceNode != null && Model.SelectedDeviceNode.CatalogueObject.Icon != null)
        {
          retVal = Model.SelectedDeviceNode.CatalogueObject.Icon.ToImageSource();
        }

        return retVal;
      }
    }

    public override Type UIType
    {
      get { return typeof(ctrlStateWpfDashboard); }
    }
  }
}
