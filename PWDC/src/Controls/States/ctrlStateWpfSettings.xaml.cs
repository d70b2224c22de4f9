/*
 * Settings view. After the data context is set, Tag carries the add-in name and version for
 * display. Its labels and the catalogue update button are registered for translation once base
 * initialization has run.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using PWDC.Classes.Data;
using PWDC.Classes.ViewModel;
using PWDC.Classes.States;
using PWID.Interfaces;
using PWDC.Classes;
using PWID.Enumerations;

namespace PWDC.Controls.States
{
    /// <summary>
    /// Interaktionslogik für ctrlStateWpfSettings.xaml
    /// </summary>
    public partial class ctrlStateWpfSettings : ctrlStateWpf
    {
        public ctrlStateWpfSettings()
        {
            InitializeComponent();
        }

        protected override void SetDataContext()
        {
            base.SetDataContext();

            // Name and version separated by one space; this reads the add-in's name and version
            // properties.
            this.Tag = ((IQuaneVelInfomation)StateMachine.Addin).Name + " " + ((IQuaneVelDescriptor)StateMachine.Addin).Version;
        }

        protected override void OnInitialized()
        {
            base.OnInitialized();
            AddTranslateControl(lblGeneralSettings);
            AddTranslateControl(lblLanguage);
            AddTranslateControl(lblRepresentation);
            AddTranslateControl(lblShowIntermediateStates);
            AddTranslateControl(lblShowLastCommunication);
            AddTranslateControl(btUpdateDeviceCatalogue);
        }

    }
}
