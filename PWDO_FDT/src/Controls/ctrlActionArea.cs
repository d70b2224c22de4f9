/*
 * Hosts a bar of action buttons for a DTM user interface: application-specific buttons on the
 * left, a separator, then standard OK, Cancel, Apply or Close buttons and an optional help icon.
 * Initialize swaps in the two action sources, re-subscribes to their change events and calls
 * UpdateOrCreateButtons. That method rebuilds the bar through CreateButtons only when the set of
 * action ids differs from the ids recorded at the last build; otherwise it only updates Enabled
 * states. Each button carries either an int action id or a StandardButtonType in Tag, and the
 * click handlers use that tag to invoke the matching action. Calls from other threads are passed
 * to the GUI thread through the supplied invoker.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Linq;

// Hilfsfunktionen für die PWDebug-Klasse (Tracing)
using PWUtil5;

//Schnittstellen zu QuaneVel
using PWID;
using PWID.Interfaces;

//Schnittstellen  und Datentypen FDT
using Fdt;
using Fdt.Dtm;
using Fdt.Dtm.Functions;
using Fdt.Dtm.Ui;

namespace PWDO_FDT.Controls
{
    /// <summary>
    /// defines a custom control that is used to show the standard and the DTM specific actions
    /// </summary>
    public class ctrlActionArea : UserControl
    {
        /// <summary>
        /// Button sizes and gaps in pixels; the help button is a square of CBUTTONHEIGHT on each
        /// side.
        /// </summary>
        const int CBUTTONHEIGHT = 22;
        const int CBUTTONWIDTH = 100;
        const int CBUTTONDISTANCE = 8;
        /// <summary>
        /// Extra gap placed after the custom buttons and reserved for the help button in the width
        /// calculation.
        /// </summary>
        const int CBUTTONSEPARATIONSPACEWIDTH = 30;

        private System.ComponentModel.IContainer components;
        private PWUtil5.ButtonLibrary.ButtonBar buttonBar;

        /// <summary>
        /// Either source may be null; every use checks for null first, and a null source simply
        /// contributes no buttons.
        /// </summary>
        private IStandardActions m_StandardActions;
        private IApplicationSpecificActions m_CustomActions;
        private IQuaneVelGUIThreadInvoker m_GUIThreadInvoker;
        /// <summary>
        /// Guard in StandardButton_Click: while one standard action is being invoked, further
        /// standard clicks are ignored.
        /// </summary>
        private bool m_ActionActive;
        /// <summary>
        /// Default captions, replaced by SetLanguage and read by CreateButtons when buttons are
        /// built.
        /// </summary>
        private string m_OkStr = "&OK";
        private string m_CancelStr = "&Cancel";
        private string m_ApplyStr = "&Apply";
        private string m_CloseStr = "&Close";
        /// <summary>
        /// Ids recorded by the last CreateButtons run; UpdateOrCreateButtons compares them with the
        /// current sets to decide whether to rebuild.
        /// </summary>
        private List<int> m_ActiveCustomActionList;
        private List<StandardActionId> m_ActiveStandardActionList;

        /// <summary>
        /// defines the standard buttons
        /// </summary>
        private enum StandardButtonType
        {
            Ok = 0,
            Apply = 1,
            Cancel = 2,
            Close = 3,
            Help = 4,
        }

        /// <summary>
        /// defines a new instance of the <see cref="ctrlActionArea"/> class.
        /// </summary>
        public ctrlActionArea(IQuaneVelGUIThreadInvoker guithreadinvoker)
        {
            InitializeComponent();

            // The invoker must be non-null, because Initialize and both change handlers
            // dereference it without checking.
            m_GUIThreadInvoker = guithreadinvoker;
            m_ActiveCustomActionList = new List<int>();
            m_ActiveStandardActionList = new List<StandardActionId>();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            UnregisterEvents();
            m_StandardActions = null;
            m_CustomActions = null;
            base.Dispose(disposing);
        }

        /// <summary>
        /// Initializes this instance.
        /// </summary>
        /// <param name="language">The language of QuaneVel.</param>
        /// <param name="standardActions">The standard actions.</param>
        /// <param name="customActions">The custom actions.</param>
        public void Initialize(clsLanguage language, IStandardActions standardActions, IApplicationSpecificActions customActions)
        {
            //Initialize wird intern aufgrund des abwechselnden Anhängens der
            //UC ggf. im GUI-Thread öfters aufgerufen, deshalb überschreibt das erste Aufruf
            //aber den nachfolgenden etwas.
            //Das soll ggf. beachtet werden um das Erzeugen von vielen Buttons und
            //damit Flackern zu vermeiden.
            //Aufgrund der nachfolgenden Events wird das aber evtl. nachfolgend wieder bereinigt.

            //Wenn dieser Aufruf nicht aus dem GUI-Thread kommt: Invoke und wieder Raus
            if (m_GUIThreadInvoker.InvokeRequired)
            {
                // The method re-enters itself on the GUI thread with the same arguments, and the
                // return stops the off-thread call from also doing the work.
                m_GUIThreadInvoker.Invoke(new Action(() => Initialize(language, standardActions, customActions)));
                return;
            }

            // A null language keeps the current captions.
            if (language != null)
                this.SetLanguage(language);

            //Events abmelden
            UnregisterEvents();

            //Actions holen und hängen
            m_StandardActions = standardActions;
            // The old sources are unsubscribed just above and the new ones subscribed right after,
            // so calling Initialize again with the same sources does not add a second handler.
            m_CustomActions = customActions;

            //Events anmelden
            RegisterEvents();

            //Die Buttons anzeigen
            UpdateOrCreateButtons();
        }

        /// <summary>
        /// Captions are looked up under this control's Name with built-in fallbacks; buttons that
        /// already exist are relabelled, so a language change needs no rebuild.
        /// </summary>
        public void SetLanguage(clsLanguage language)
        {
            string id = this.Name;
            m_OkStr = language.GetString(id, "btOk", "&OK");
            m_CancelStr = language.GetString(id, "btCancel", "&Abbruch");
            m_ApplyStr = language.GetString(id, "btApply", "&Übernehmen");
            m_CloseStr = language.GetString(id, "btClose", "&Close");

            foreach (Control button in buttonBar.Controls)
            {
                // Only tags holding a StandardButtonType yield a value. Custom buttons with int
                // tags and the separator are skipped, and the image-only help button has no case,
                // so it gets no text.
                var buttonType = button.Tag as StandardButtonType?;
                if (buttonType.HasValue)
                {
                    switch (buttonType.Value)
                    {
                        case StandardButtonType.Ok:
                            button.Text = m_OkStr;
                            break;
                        case StandardButtonType.Apply:
                            button.Text = m_ApplyStr;
                            break;
                        case StandardButtonType.Cancel:
                            button.Text = m_CancelStr;
                            break;
                        case StandardButtonType.Close:
                            button.Text = m_CloseStr;
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Specialized comparer that determines whether two collections contain the same data even if it is
        /// in a different order.
        /// </summary>
        /// <remarks>
        /// http://stackoverflow.com/questions/23982223/compound-c-sharp-equals-operator-a-b-where-a-is-a-collection
        /// </remarks>
        /// <typeparam name="T">the generic type being used</typeparam>
        /// <param name="list1">collection one</param>
        /// <param name="list2">collection two</param>
        /// <returns>true if the two collections contain equal data</returns>
        private static bool ScrambledEquals<T>(IEnumerable<T> list1, IEnumerable<T> list2)
        {
            // Counts each element of list1, then decrements the count for each element of list2.
            // Example: {1,2,2} against {2,1,2} gives counts 1→1 and 2→2, which fall back to 0, so
            // the result is true.
            var cnt = new Dictionary<T, int>();
            foreach (T s in list1)
            {
                if (cnt.ContainsKey(s))
                {
                    cnt[s]++;
                }
                else
                {
                    cnt.Add(s, 1);
                }
            }
            foreach (T s in list2)
            {
                if (cnt.ContainsKey(s))
                {
                    cnt[s]--;
                }
                else
                {
                    // An element that never occurred in list1 decides the result at once.
                    return false;
                }
            }
            // Any non-zero count means the multiplicities differ. Example: {1,2} against {1,1}
            // leaves 1→-1 and 2→1, so the result is false.
            return cnt.Values.All(c => c == 0);
        }

        /// <summary>
        /// updates the context sensitive custom buttons and updates the enablement of the standard buttons
        /// </summary>
        private void UpdateOrCreateButtons()
        {
            // Rebuilds the bar only when the custom or standard id sets changed; otherwise only
            // the Enabled states are copied onto the existing buttons, which avoids recreating
            // controls on every change event.
            FdtList<ApplicationSpecificActionItem> actions = null;
            var recreate = false;
            if (m_CustomActions != null)
            {
                actions = m_CustomActions.ApplicationSpecificActionItemSet;
            }
            // A missing or empty custom list forces a rebuild only if custom buttons exist from
            // the previous build.
            if (actions == null || actions.Count == 0)
            {
                //Die Liste muss jetzt leer sein, können leere Buttons da sein, die entfernt werden müssen?
                recreate = (m_ActiveCustomActionList.Count > 0);
            }
            else
            {
                //Die Aktionsliste vergleichen, sind sie anders, dann müssen die Buttons neu erzeugt werden
                var actionIds = new List<int>();
                foreach (var item in actions)
                {
                    actionIds.Add(item.ActionId);
                }
                // Order is ignored, so a set that is only reordered keeps the existing buttons and
                // their positions.
                recreate = !ScrambledEquals(m_ActiveCustomActionList, actionIds);
            }
            // The standard set is compared only when the custom set is unchanged, because one
            // difference is enough to rebuild everything.
            if (!recreate)
            {
                if (m_StandardActions == null || m_StandardActions.ActionItemSet == null || m_StandardActions.ActionItemSet.Count == 0)
                {
                    //Die Liste muss jetzt leer sein, können leere Buttons da sein, die entfernt werden müssen?
                    recreate = (m_ActiveStandardActionList.Count > 0);
                }
                else
                {
                    //Die Aktionsliste vergleichen, sind sie anders, dann müssen die Buttons neu erzeugt werden
                    var actionIds = new List<StandardActionId>();
                    foreach (var item in m_StandardActions.ActionItemSet)
                    {
                        actionIds.Add(item.ActionId);
                    }
                    recreate = !ScrambledEquals(m_ActiveStandardActionList, actionIds);
                }
            }

            if (recreate)
            {
                //Die Liste der Custom Aktionen hat sich geändert, alles neu erstellen
                CreateButtons();
            }
            else
            {
                //Enablement der Buttons anpassen
                //Zunächst die herstellerspezifischen Buttons
                if (actions != null)
                {
                    // Each custom item is matched to the first button whose int Tag equals its
                    // ActionId; items without a button are ignored.
                    foreach (var actionItem in actions)
                    {
                        for (int i = 0; i < buttonBar.Controls.Count; i++)
                        {
                            if (buttonBar.Controls[i] is Button)
                            {
                                Button button = (Button)buttonBar.Controls[i];
                                if ((button.Tag is int) && ((int)button.Tag == actionItem.ActionId))
                                {
                                    button.Enabled = actionItem.Enabled;
                                    break;
                                }
                            }
                        }
                    }
                }
                // Standard enablement is copied only when a standard set exists; with a null set
                // the existing standard buttons keep their state.
                if (m_StandardActions != null && m_StandardActions.ActionItemSet != null)
                {
                    //Genau so den Enablement der Standardbuttons anpassen
                    bool cancelEnabled = true;
                    // The last Cancel item decides cancelEnabled, which stays true when there is
                    // none. It is needed because the OK button invokes Ok and then Cancel.
                    foreach (var item in m_StandardActions.ActionItemSet)
                    {
                        if (item.ActionId == StandardActionId.Cancel)
                            cancelEnabled = item.Enabled;
                    }
                    foreach (var actionItem in m_StandardActions.ActionItemSet)
                    {
                        var buttonTypes = new List<StandardButtonType>();
                        // A single action item drives several buttons: Ok drives Apply and OK, and
                        // Cancel drives Close and Cancel. Other ids leave the list empty and
                        // change nothing.
                        switch(actionItem.ActionId)
                        {
                            case StandardActionId.Help:
                                buttonTypes.Add(StandardButtonType.Help);
                                break;
                            case StandardActionId.Cancel:
                                buttonTypes.Add(StandardButtonType.Close);
                                buttonTypes.Add(StandardButtonType.Cancel);
                                break;
                            case StandardActionId.Ok:
                                buttonTypes.Add(StandardButtonType.Apply);
                                buttonTypes.Add(StandardButtonType.Ok);
                                break;
                        }
                        for (int i = 0; i < buttonBar.Controls.Count; i++)
                        {
                            if (buttonBar.Controls[i] is Button)
                            {
                                Button button = (Button)buttonBar.Controls[i];
                                if ((button.Tag is StandardButtonType) && buttonTypes.Contains((StandardButtonType)button.Tag))
                                {
                                    // Example: Ok enabled and Cancel disabled gives an enabled
                                    // Apply button but a disabled OK button, because OK also needs
                                    // Cancel.
                                    button.Enabled = actionItem.Enabled && ((StandardButtonType)button.Tag != StandardButtonType.Ok || cancelEnabled);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Erstellt die benötigten Buttons
        /// </summary>
        private void CreateButtons()
        {
            //Buttonbreite berechnen
            int w = 0; //dyn. (Custom)Buttons (n * (CBUTTONWIDTH + CBUTTONDISTANCE))
            // Width example: two custom actions give 2×108+30=246. Ok and Cancel add 2×108, making
            // 462, plus 108 for the extra button when both exist, making 570. Help adds 30, for
            // 600.
            int buttonposleft = CBUTTONDISTANCE;
            int standardButtonNumber = 0;
            bool bHaveHelpButton = false;
            bool bHaveCancelButton = false;
            bool bShowCancel = false;
            bool bHaveOkItem = false;
            bool bSwitchCancelAndApply = false;
            StandardActionItem cancelItem = null;
            StandardActionItem okItem = null;
            int tabindex = 1;

            // Both id lists are rebuilt below. The standard list records every item, including
            // Help, while the custom list gets one id per button created.
            m_ActiveCustomActionList.Clear();
            m_ActiveStandardActionList.Clear();
            FdtList<ApplicationSpecificActionItem> custom_actions = null;
            if (m_CustomActions != null)
            {
                custom_actions = m_CustomActions.ApplicationSpecificActionItemSet;
            }
            if (custom_actions != null)
            {
                foreach (var it in custom_actions)
                {
                    w += CBUTTONWIDTH + CBUTTONDISTANCE;
                }
                // The separator gap is added only when at least one custom action exists.
                if (w > 0)
                    w += CBUTTONSEPARATIONSPACEWIDTH;
            }
            if ((m_StandardActions != null) && (m_StandardActions.ActionItemSet != null))
            {
                foreach (var it in m_StandardActions.ActionItemSet)
                {
                    m_ActiveStandardActionList.Add(it.ActionId);
                    switch (it.ActionId)
                    {
                        case StandardActionId.Help:
                            bHaveHelpButton = true;
                            break;
                        case StandardActionId.Cancel:
                            standardButtonNumber++;
                            bHaveCancelButton = true;
                            cancelItem = it;
                            break;
                        case StandardActionId.Ok:
                            standardButtonNumber++;
                            bHaveOkItem = true;
                            okItem = it;
                            break;
                    }
                }
                w += standardButtonNumber * (CBUTTONWIDTH + CBUTTONDISTANCE);
                if (bHaveCancelButton)
                {
                    // With both Ok and Cancel, three buttons appear: OK, Cancel and Apply, and
                    // Close is dropped. With only Cancel, a Close button appears; with only Ok,
                    // only Apply appears.
                    if (bHaveOkItem)
                    {
                        //If the DTM has an OK and an Apply button, the Cancel button is displayed as Close
                        bHaveCancelButton = false;
                        bSwitchCancelAndApply = true;
                        bShowCancel = true;
                        w += CBUTTONWIDTH + CBUTTONDISTANCE;
                    }
                }
                if (bHaveHelpButton)
                    w += CBUTTONSEPARATIONSPACEWIDTH;
            }

            this.SuspendLayout();
            this.buttonBar.SuspendLayout();

            //Die Buttons in der Buttonbar aufräumen
            while (buttonBar.Controls.Count > 0)
            {
                // Old buttons are removed and disposed one by one, so their handles and click
                // handlers go away with them.
                Control ot = buttonBar.Controls[0];
                this.buttonBar.Controls.Remove(ot);
                ot.Dispose();
                ot = null;
            }
            this.buttonBar.Controls.Clear();

            //Breite im Steuerelement setzen
            this.buttonBar.SetDefaultWidth(w);

            // es gibt eine Liste von herstellerspezifischen Aktionen: diese sind immer am rechten Rand
            if (custom_actions != null && custom_actions.Count > 0)
            {
                // Custom buttons are laid out left to right from CBUTTONDISTANCE, 108 pixels
                // apart. Tab order follows creation order, continuing into the standard buttons.
                foreach (var actionbutton in custom_actions)
                {
                    Button button = CreateButton(buttonposleft, false, tabindex++);
                    m_ActiveCustomActionList.Add(actionbutton.ActionId);
                    //wieder erhöhen
                    buttonposleft += CBUTTONWIDTH + CBUTTONDISTANCE;
                    //jetzt wieder den Text und Aktivierung zuweisen
                    SetButton(button, actionbutton.Label, actionbutton.Enabled, actionbutton.ActionId);
                    this.buttonBar.Controls.Add(button);
                }

                // The separator follows the last custom button, and the standard buttons start 30
                // pixels after it.
                Control separator = CreateSeparator(buttonposleft);
                this.buttonBar.Controls.Add(separator);
                this.buttonBar.SetFixedControl(separator, true);
                buttonposleft += CBUTTONSEPARATIONSPACEWIDTH;
            }

            //Die Standard oder Help Actions
            if (bSwitchCancelAndApply)
            {
                // The OK button is created first and is enabled only when both the Ok and the
                // Cancel items are enabled, since its click invokes both.
                Button button = CreateButton(buttonposleft, true, tabindex++);
                //wieder erhöhen
                buttonposleft += CBUTTONWIDTH + CBUTTONDISTANCE;
                //jetzt wieder den Text und Aktivierung zuweisen
                SetButton(button, m_OkStr, okItem.Enabled && cancelItem.Enabled, StandardButtonType.Ok);
                this.buttonBar.Controls.Add(button);
            }

            if (bShowCancel)
            {
                Button button = CreateButton(buttonposleft, true, tabindex++);
                //wieder erhöhen
                buttonposleft += CBUTTONWIDTH + CBUTTONDISTANCE;
                //jetzt wieder den Text und Aktivierung zuweisen
                SetButton(button, m_CancelStr, cancelItem.Enabled, StandardButtonType.Cancel);
                this.buttonBar.Controls.Add(button);
            }

            // Apply forwards only the Ok action, so its state follows the Ok item alone.
            if (bHaveOkItem)
            {
                Button button = CreateButton(buttonposleft, true, tabindex++);
                //wieder erhöhen
                buttonposleft += CBUTTONWIDTH + CBUTTONDISTANCE;
                //jetzt wieder den Text und Aktivierung zuweisen
                SetButton(button, m_ApplyStr, okItem.Enabled, StandardButtonType.Apply);
                this.buttonBar.Controls.Add(button);
            }

            // Close stays false when Ok also exists, so Close and Cancel never appear together.
            if (bHaveCancelButton)
            {
                Button button = CreateButton(buttonposleft, true, tabindex++);
                //wieder erhöhen
                buttonposleft += CBUTTONWIDTH + CBUTTONDISTANCE;
                //jetzt wieder den Text und Aktivierung zuweisen
                SetButton(button, m_CloseStr, cancelItem.Enabled, StandardButtonType.Close);
                this.buttonBar.Controls.Add(button);
            }

            //noch zusätzlich den Help-Button rechts anhängen?
            if (bHaveHelpButton)
            {
                // The help button ignores buttonposleft for its position; CreateHelpButton places
                // it at the right edge of this control.
                CreateHelpButton(buttonposleft, tabindex++);
            }
            
            this.buttonBar.ResumeLayout(true);
            this.ResumeLayout(true);
            // The whole area hides itself when no sources provide any button.
            this.Visible = (this.buttonBar.Controls.Count > 0);
        }

        /// <summary>
        /// The Tag type chosen by the caller (int for custom, StandardButtonType for standard) must
        /// match the click handler attached in CreateButton.
        /// </summary>
        private void SetButton(Control button, string text, bool enabled, object tag)
        {
            button.Text = text;
            button.Enabled = enabled;
            button.Tag = tag;
        }
        
        /// <summary>
        /// Meldet der Eventhandler an der Action-Liste des Gerätes an
        /// </summary>
        private void RegisterEvents()
        {
            // Handlers are attached only to non-null sources; UnregisterEvents removes them with
            // the same null checks.
            if (m_StandardActions != null)
            {
                m_StandardActions.StandardActionItemSetChanged += 
                    new StandardActionItemSetChangedHandler(StandardActions_StandardActionItemSetChanged);
            }
            if (m_CustomActions != null)
            {
                m_CustomActions.ApplicationSpecificActionItemSetChanged +=
                    new ApplicationSpecificActionHandler(CustomActions_ApplicationSpecificActionItemSetChanged);
            }
        }

        /// <summary>
        /// Meldet den Eventhandler ab
        /// </summary>
        private void UnregisterEvents()
        {
            if (m_StandardActions != null)
            {
                m_StandardActions.StandardActionItemSetChanged -=
                    new StandardActionItemSetChangedHandler(StandardActions_StandardActionItemSetChanged);
            }
            if (m_CustomActions != null)
            {
                m_CustomActions.ApplicationSpecificActionItemSetChanged -=
                    new ApplicationSpecificActionHandler(CustomActions_ApplicationSpecificActionItemSetChanged);
            }
        }

        /// <summary>
        /// Baut den Help-Button ganz rechts auf
        /// </summary>
        private Button CreateHelpButton(int left, int tabindex)
        {
            // The button is disposed in finally if a setup step throws before the local is set to
            // null, which happens only after buttonBar has taken the button.
            Button res = null;
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ctrlActionArea));

            PWUtil5.ButtonLibrary.CommandButton btHelp = new PWUtil5.ButtonLibrary.CommandButton();
            try
            {
                btHelp.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
                btHelp.Cursor = System.Windows.Forms.Cursors.Hand;
                btHelp.Image = ((System.Drawing.Image)(resources.GetObject("Help")));
                btHelp.Name = "btHelp";
                btHelp.Size = new System.Drawing.Size(CBUTTONHEIGHT, CBUTTONHEIGHT);
                btHelp.TabIndex = tabindex;
                btHelp.TabStop = true;
                // Centres the button vertically: with a Height of 30 and a 22-pixel button, Top is
                // 4.
                btHelp.Top = (Height - btHelp.Height) / 2;
                // Aligns the button to the right edge with an 8-pixel margin, measured from this
                // control's current Width.
                btHelp.Left = Width - btHelp.Width - CBUTTONDISTANCE;
                btHelp.Tag = StandardButtonType.Help;
                btHelp.Click += new System.EventHandler(StandardButton_Click);
                this.buttonBar.Controls.Add(btHelp);
                res = btHelp;
                btHelp = null;
            }
            finally
            {
                if (btHelp != null)
                {
                    btHelp.Dispose();
                }
            }
            return res;
        }

        /// <summary>
        /// Erstellt einen neuen Button.
        /// </summary>
        private Button CreateButton(int left, bool isStandardButton, int tabindex)
        {
            // Uses the same handover pattern as CreateHelpButton, but the returned button is not
            // yet in buttonBar; the caller sets its text and tag and adds it.
            Button res = null;
            var button = new PWUtil5.ButtonLibrary.CommandButton();
            try
            {
                button.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
                button.Size = new System.Drawing.Size(CBUTTONWIDTH, CBUTTONHEIGHT);
                button.Left = left;
                button.Top = (Height - button.Height) / 2;
                // The handler decides how Tag is read: CustomButton_Click casts it to int, and
                // StandardButton_Click casts it to StandardButtonType.
                if (isStandardButton)
                {
                    button.Click += new System.EventHandler(StandardButton_Click);
                }
                else
                {
                    button.Click += new System.EventHandler(CustomButton_Click);
                }
                button.TabIndex = tabindex;
                button.TabStop = true;
                res = button;
                button = null;
            }
            finally
            {
                if (button != null)
                {
                    button.Dispose();
                }
            }
            return res;
        }

        /// <summary>
        /// Erstellt einen neuen Trenner.
        /// </summary>
        private Control CreateSeparator(int left)
        {
            // An empty, borderless label that only occupies the 30-pixel gap between the custom
            // and standard buttons.
            Control res = null;
            var separator = new Label();
            try
            {
                separator.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
                separator.Size = new System.Drawing.Size(CBUTTONSEPARATIONSPACEWIDTH, CBUTTONHEIGHT);
                separator.Left = left;
                separator.BorderStyle = BorderStyle.None;
                separator.Text = "";
                res = separator;
                separator = null;
            }
            finally
            {
                if (separator != null)
                {
                    separator.Dispose();
                }
            }
            return res;
        }

        /// <summary>
        /// Eventhandler bei Änderung der Aktionen
        /// </summary>
        private void CustomActions_ApplicationSpecificActionItemSetChanged(FdtList<ApplicationSpecificActionItem> newActionItemSet)
        {
            // The handler re-invokes itself on the GUI thread. The passed list is not used;
            // UpdateOrCreateButtons reads the current sets from the sources, and exceptions are
            // shown here instead of reaching the event source.
            try
            {
                PWDebug.TraceIn();
                if (m_GUIThreadInvoker.InvokeRequired)
                {
                    m_GUIThreadInvoker.Invoke(new ApplicationSpecificActionHandler(CustomActions_ApplicationSpecificActionItemSetChanged), new object[] { newActionItemSet });
                }
                else
                {
                    //Die UI neu erstellen.
                    UpdateOrCreateButtons();
                }
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Eventhandler bei Änderung der Standardaktionen
        /// </summary>
        private void StandardActions_StandardActionItemSetChanged(FdtList<StandardActionItem> newActionItemSet)
        {
            // Works like the custom handler: it marshals to the GUI thread and then compares and
            // updates the buttons against the current standard set.
            try
            {
                PWDebug.TraceIn();
                if (m_GUIThreadInvoker.InvokeRequired)
                {
                    m_GUIThreadInvoker.Invoke(new StandardActionItemSetChangedHandler(StandardActions_StandardActionItemSetChanged), new object[] { newActionItemSet });
                }
                else
                {
                    //Die UI neu erstellen.
                    UpdateOrCreateButtons();
                }
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        private void CustomButton_Click(object sender, EventArgs e)
        {
            try
            {
                PWDebug.TraceIn();
                if (m_CustomActions != null)
                {
                    var button = (Button)sender;
                    // The Tag holds the ActionId stored by SetButton when the custom button was
                    // created.
                    int tag = (int)button.Tag;
                    m_CustomActions.InvokeApplicationSpecificAction(tag);
                }
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        private void StandardButton_Click(object sender, EventArgs e)
        {
            try
            {
                PWDebug.TraceIn();
                // The flag is set before invoking and reset in finally, so an exception from the
                // action still clears it and is then reported by the outer catch.
                if (!m_ActionActive && m_StandardActions != null)
                {
                    m_ActionActive = true;
                    try
                    {
                        Button button = (Button)sender;
                        StandardButtonType tag = (StandardButtonType)(button.Tag);
                        switch (tag)
                        {
                            case StandardButtonType.Apply:
                                m_StandardActions.InvokeStandardAction(StandardActionId.Ok);
                                break;
                            case StandardButtonType.Ok:
                                m_StandardActions.InvokeStandardAction(StandardActionId.Ok);
                                // OK is Apply followed by Cancel, which the DTM expects in order
                                // to close after the values are accepted.
                                m_StandardActions.InvokeStandardAction(StandardActionId.Cancel); //DTMs erwarten hier Cancel!
                                break;
                            case StandardButtonType.Cancel:
                                m_StandardActions.InvokeStandardAction(StandardActionId.Cancel);
                                break;
                            case StandardButtonType.Close:
                                m_StandardActions.InvokeStandardAction(StandardActionId.Cancel);//DTMs erwarten hier Cancel!
                                break;
                            case StandardButtonType.Help:
                                m_StandardActions.InvokeStandardAction(StandardActionId.Help);
                                break;
                        }
                    }
                    catch(Exception ex)
                    {
                        throw ex;
                    }
                    finally
                    {
                        m_ActionActive = false;
                    }
                }
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        #region Vom Windows.Forms.Designer generierter Code

        /// <summary>
        /// Designer layout: the button bar fills the control, which starts at 196 pixels wide and
        /// CBUTTONSEPARATIONSPACEWIDTH pixels high.
        /// </summary>
        private void InitializeComponent()
        {
            this.buttonBar = new PWUtil5.ButtonLibrary.ButtonBar();
            this.SuspendLayout();
            // 
            // buttonBar
            // 
            this.buttonBar.Dock = System.Windows.Forms.DockStyle.Fill;
            this.buttonBar.Location = new System.Drawing.Point(0, 0);
            this.buttonBar.Name = "buttonBar";
            this.buttonBar.Size = new System.Drawing.Size(196, CBUTTONSEPARATIONSPACEWIDTH);
            this.buttonBar.TabIndex = 0;
            this.buttonBar.Text = "buttonBar1";
            this.buttonBar.UseMaxLeftOffset = false;
            // 
            // ctrlActionArea
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.buttonBar);
            this.Name = "ctrlActionArea";
            this.Size = new System.Drawing.Size(196, CBUTTONSEPARATIONSPACEWIDTH);
            this.ResumeLayout(false);
        }

        #endregion

    }
}
