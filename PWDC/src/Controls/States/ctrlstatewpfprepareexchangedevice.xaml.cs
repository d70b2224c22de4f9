/*
 * State control with yes and no buttons plus title, description and question text. Its constructor
 * loads the layout and registers those five elements for translation, and it adds no other
 * behaviour.
 */
using PWDC.Classes.States;


namespace PWDC.Controls.States
{
    public partial class ctrlStateWpfPrepareExchangeDevice :ctrlStateWpf 
    {

        public ctrlStateWpfPrepareExchangeDevice() : base()
        {
            
            InitializeComponent();

            AddTranslateControl(btNo);
            AddTranslateControl(btYes);
            AddTranslateControl(txtDescription);
            AddTranslateControl(txtQuestion);
            AddTranslateControl(txtTitle);

        }


        #region ovverrides
       

       
 
 

        #endregion

        #region events

        #endregion



       
    }
}
