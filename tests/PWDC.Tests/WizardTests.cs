/*
 * Drives the PWDC add-in's wizard inside the frame that DeviceObjectFixture starts, from the test
 * thread. Each step that touches the state machine, its model or the frame goes through On, which
 * runs it on the GUI thread and fails the test if it has not ended after two minutes. Wizard takes
 * the place of the WPF main control: file and caption dialogs are answered from its File and
 * Caption fields, and a message box only stores its actions in Answers, which the test then calls.
 * Wait polls the machine until it reaches the wanted state, and helpers such as Found, Listed and
 * Use chain these waits into a search. Each test starts and ends with the PWDC data folder
 * deleted.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using PWDC.Classes;
using PWDC.Classes.Data;
using PWDC.Classes.Data.DataFile;
using PWDC.Classes.Functions;
using PWDC.Classes.States;
using PWDC.Classes.ViewModel;
using PWDC.Interfaces;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Interfaces;
using PWUtil5;
using Xunit;

namespace PWDC.Tests
{
    /// <summary>
    /// The wizard of the frame's PWDC add-in, built as ctrlPWDCWpf builds it: its state machine and model, and the
    /// kernel's progress windows handed to it. WPF does not run here, so this class stands for the WPF main control:
    /// it keeps the last message box's answers, and gives what the user types into the favourite and file dialogs.
    /// </summary>
    internal class Wizard : IDCUiWrapper, IDisposable
    {
        /// <summary>
        /// The frame's main form. It is the owner of the dialogs and the target of every invoke.
        /// </summary>
        private readonly Form m_Frame;
        public readonly clsStateMachine Machine;
        /// <summary>
        /// Replaced by each MessageBox call. The tests answer a box by calling Answers[0], the
        /// first action it was given. No action runs until a test calls one.
        /// </summary>
        public Action[] Answers;
        /// <summary>
        /// Caption is typed as the description into the form that ShowDialog(Form) opens. File is
        /// the path handed back from every file dialog, for export and import alike.
        /// </summary>
        public string Caption = "", File = "";

        public Wizard(clsPWAddin addin, Form frame)
        {
            m_Frame = frame;
            // The machine gets this object as its UI, so its dialogs, message boxes and progress
            // windows come back to the members below.
            Machine = new clsStateMachine(addin, this, true);
            // The handler stays on the kernel until Dispose removes it, which is why each test
            // creates its Wizard in a using block.
            addin.UIKernel.SetExternalProgressWindow += Progress;
        }

        private void Progress(object sender, QuaneVelEventSetExternalProgressWindowArgs e)
        {
            // Sets Handled together with a window built here, so the kernel gets this wizard's
            // progress window for its request, with the request's invoke id, source, title and
            // loaded callback passed on.
            e.Handled = true;
            e.ProgressWindow = new clsQuaneVelProgressWindow(this, Machine, Machine.Addin.UIKernel.GUIThreadInvoker, e.InvokeId, e.Source, e.Title, e.WindowloadedCallback);
        }

        public void Dispose() { Machine.Addin.UIKernel.SetExternalProgressWindow -= Progress; }

        /// <summary>
        /// Parent and the invoke members go to the frame's form, so work the machine marshals runs
        /// on the frame's GUI thread.
        /// </summary>
        public IWin32Window Parent => m_Frame;
        public bool InvokeRequired => m_Frame.InvokeRequired;
        public IAsyncResult BeginInvoke(Delegate method, params object[] args) => m_Frame.BeginInvoke(method, args);
        public bool ControlInitializationActive { get; set; }
        public bool ShowDeviceDtmUi(QuaneVelEnumUserinterfaceType uitype, string uiinfo) => false;
        public bool CloseControl(enumState? state = null) => true;
        public void ShowStateUI(clsState state, bool force = false) { }
        /// <summary>
        /// Casts to FileDialog, so any other CommonDialog would throw. The file name is set to File
        /// and OK is returned without anything being shown.
        /// </summary>
        public DialogResult ShowDialog(CommonDialog dlg) { ((FileDialog)dlg).FileName = File; return DialogResult.OK; }
        public void ShowDialog(Form frm)
        {
            // Once the modal form is visible, this types Caption into txtDescription and clicks
            // btOK, so ShowDialog can return. If either control is missing, Find(...)[0] throws.
            frm.Shown += (s, e) => { frm.Controls.Find("txtDescription", true)[0].Text = Caption; ((Button)frm.Controls.Find("btOK", true)[0]).PerformClick(); };
            frm.ShowDialog(m_Frame);
        }
        public void MessageBox(string text, enumMsgBoxButtons buttons, params Action[] actionlist) { Answers = actionlist; }
        public void SetProgress(float progress) { }
        public void ShowHelp() { }
        public void ShowWaitWindow(string title) { }
        public void HideWaitWindow() { }
        public void ShowStateList() { }
    }

    /// <summary>The wizard's jobs in the started frame, from its buttons (state actions and commands) to their results.</summary>
    public class WizardTests : IClassFixture<DeviceObjectFixture>, IDisposable
    {
        /// <summary>
        /// Shared by all tests in this class. xUnit creates a new WizardTests for each test, so the
        /// constructor and Dispose wrap every single test.
        /// </summary>
        private readonly DeviceObjectFixture m_F;

        public WizardTests(DeviceObjectFixture f)
        {
            m_F = f;
            // Deleting before the test as well means data left by an earlier run does not change
            // what the wizard lists.
            RemoveData();
        }

        /// <summary>The wizard's data that a test writes (favourites, AutoSave, settings) goes when it is done.</summary>
        public void Dispose() => RemoveData();

        private void RemoveData()
        {
            // The PWDC folder under the frame's common settings path, deleted recursively with all
            // it holds.
            string data = Path.Combine(m_F.Main.SystemInformation.CommonAppSettingsPath, "PWDC");
            if (Directory.Exists(data)) Directory.Delete(data, true);
        }

        /// <summary>On the GUI thread; fails when it does not answer.</summary>
        private T On<T>(Func<T> f)
        {
            // Queues f on the frame's GUI thread, waits up to 120000 ms (two minutes) for it, and
            // returns its value through EndInvoke, cast from object.
            IAsyncResult ar = m_F.Main.BeginInvoke(f);
            Assert.True(ar.AsyncWaitHandle.WaitOne(120000), "GUI thread blocked");
            return (T)m_F.Main.EndInvoke(ar);
        }

        /// <summary>
        /// Wraps the action in a function that returns 0, so it gets the same GUI-thread run and
        /// timeout check.
        /// </summary>
        private void On(Action a) => On(() => { a(); return 0; });

        /// <summary>
        /// Creates the wizard on the GUI thread, like every later call on its machine. The add-in
        /// is taken from the frame by Consts.CADDIN_ID.
        /// </summary>
        private Wizard Start() => On(() => new Wizard((clsPWAddin)m_F.Main.GetAddin(Consts.CADDIN_ID), m_F.Main));

        private T Wait<T>(Wizard w, enumState state) where T : clsState
        {
            // Polls the current state up to 600 times, 100 ms apart, which is about a minute plus
            // the GUI round trips. A null current state counts as not reached.
            for (int i = 0; i < 600 && On(() => w.Machine.CurrentState?.State) != state; i++) Thread.Sleep(100);
            clsState s = On(() => w.Machine.CurrentState);
            // If the wanted state is not reached, the message shows the state that was reached
            // and, for the error state, its first error text. The cast to T then expects that
            // state's class.
            Assert.True(s?.State == state, s?.State + " " + (s as clsStateError)?.ErrorList.FirstOrDefault()?.DisplayText);
            return (T)s;
        }

        /// <summary>
        /// Commands execute on the GUI thread with a null parameter.
        /// </summary>
        private void Run(System.Windows.Input.ICommand command) => On(() => command.Execute(null));

        /// <summary>
        /// Single throws unless exactly one action of the state has this name.
        /// </summary>
        private void Act(clsState state, string name) => Run(state.ActionList.Single(a => a.Name == name).Command);

        /// <summary>
        /// Executes the command of the one template whose favourite has this caption. The callers
        /// run it inside On.
        /// </summary>
        private static void Select(System.Collections.Generic.List<clsDataFileTemplateViewModel> list, string caption)
            => list.Single(t => t.Favorite.Caption == caption).Command.Execute(null);

        /// <summary>"Search new device" on the start page.</summary>
        private clsStateSelectCommunication NewSearch(Wizard w)
        {
            // Only when the model accepts a null template is the machine sent on, with
            // SetNextState given the Start state's stack item. The test then waits for
            // SelectCommunication.
            On(() => { if (w.Machine.Model.MyScanSetTemplate(null)) w.Machine.SetNextState(w.Machine.GetStateStackItem(enumState.Start)); });
            return Wait<clsStateSelectCommunication>(w, enumState.SelectCommunication);
        }

        /// <summary>A new search: the gateway, "Continue search"; the scan lists the bus devices.</summary>
        private clsStateSelectDevice Found(Wizard w, string caption)
        {
            clsStateSelectCommunication select = NewSearch(w);
            // Flattens the catalogue groups. First throws when no communication item has this
            // caption.
            clsCatalogueItemCommunication gateway = select.CatalogItemList.SelectMany(g => g.CatalogueList).First(c => c.Caption == caption);
            On(() => { if (w.Machine.Model.SetCommunicationItem(gateway)) w.Machine.SetNextState(select); });
            // Waits for CommunicationParameter as a plain clsState, since only its
            // btContinueSearch action is needed.
            Act(Wait<clsState>(w, enumState.CommunicationParameter), "btContinueSearch");
            return Listed(w);
        }

        /// <summary>The end of a scan: the bus devices listed.</summary>
        private clsStateSelectDevice Listed(Wizard w)
        {
            clsStateSelectDevice found = Wait<clsStateSelectDevice>(w, enumState.SelectDevice);
            // The simulated bus must give address 0 with tag PT-101 and address 1 with tag TT-102,
            // in this order. Index 0 or 1 in Use picks one of these.
            Assert.Equal(new[] { "0 PT-101", "1 TT-102" }, found.DeviceTopologyNodeList.Select(n => n.DeviceAddress + " " + n.TopologyNode.Tag));
            return found;
        }

        /// <summary>"Use selected device" with the found device at the index.</summary>
        private T Use<T>(Wizard w, clsStateSelectDevice found, int index, enumState state) where T : clsState
        {
            // The node is selected on the GUI thread before the action reads it.
            On(() => found.SelectedNode = found.DeviceTopologyNodeList[index]);
            Act(found, "btUseSelectedDevice");
            return Wait<T>(w, state);
        }

        /// <summary>A new search with the HART gateway, the found device at address 0.</summary>
        private clsState Search(Wizard w) => Use<clsState>(w, Found(w, "HART Gateway"), 0, enumState.DeviceParameter);

        [Fact]
        public void SearchFindsTheBusDevicesAndLoadsTheChosenOne()
        {
            using (Wizard w = Start())
            {
                Search(w);
                // The model's selected node is the device that was loaded.
                IQuaneVelProjectNode device = w.Machine.Model.SelectedDeviceNode;
                Assert.Equal("HART Device", device.CatalogueObject.Name);
                // The device must sit under the first child of the communication node the search
                // created.
                Assert.Equal(w.Machine.Model.CommunicationProjectNode.Children[0].Id, device.Parents[0].Id);
            }
        }

        /// <summary>
        /// TT-102, which two DTMs fit (FDT 1.2 and FDT 2), is loaded with one, at the address it was found at and with its
        /// tag; the choice among them stays listed.
        /// </summary>
        [Fact]
        public void DeviceThatTwoDtmsFitIsLoadedWithOneOfThem()
        {
            using (Wizard w = Start())
            {
                // Index 1 is TT-102, found behind "HART Gateway 2".
                Use<clsState>(w, Found(w, "HART Gateway 2"), 1, enumState.DeviceParameter);
                IQuaneVelProjectNode device = w.Machine.Model.SelectedDeviceNode;
                Assert.Equal("HART Temperature Device", device.CatalogueObject.Name);
                Assert.Equal(w.Machine.Model.CommunicationProjectNode.Children[0].Id, device.Parents[0].Id);
                // Address and tag are those the scan listed for this device.
                Assert.Equal("1 TT-102", device.Address + " " + device.Tagname);
                Assert.False(On(() => w.Machine.GetStateStackItem(enumState.SelectDtm).IntermediateState));
            }
        }

        /// <summary>
        /// Device exchange of the connected TT-102, Yes, OK: the search lists the bus devices again, and TT-102 picked
        /// there goes in as the old device (its data from the clipboard) at its address, where an upload reads it.
        /// </summary>
        [Fact]
        public void DeviceExchangePutsTheOldDeviceAtTheFoundAddress()
        {
            using (Wizard w = Start())
            {
                clsState device = Use<clsState>(w, Found(w, "HART Gateway 2"), 1, enumState.DeviceParameter);
                // Connects the device first, so the exchange starts from a connected device.
                On(() => w.Machine.Model.ConnectDevice());
                Act(device, "btExchangeDevice");
                // PrepareDeviceExchange is answered through its YesCommand, and the message box
                // that follows through its first action.
                Run(Wait<clsStatePrepareDeviceExchange>(w, enumState.PrepareDeviceExchange).YesCommand);
                On(() => w.Answers[0]());
                // Listed checks that the same two devices are found again. Index 1 takes TT-102
                // once more.
                device = Use<clsState>(w, Listed(w), 1, enumState.DeviceParameter);
                IQuaneVelProjectNode node = w.Machine.Model.SelectedDeviceNode;
                Assert.Equal("1 TT-102", node.Address + " " + node.Tagname);
                // The model holds no clipboard node after the exchange.
                Assert.Null(w.Machine.Model.ClipboardNode);
                On(() => w.Machine.Model.ConnectDevice());
                // The device state must offer exactly one upload function, and it runs after the
                // device is connected again.
                Run(device.NodeFunctionList.Single(f => f.FunctionType == enumFunctionType.Upload).Command);
                // The node's object pointer is the loaded DTM. Its public field Values, a string
                // dictionary, is read by reflection.
                object dtm = node.EndGetObjectPointer(node.BeginGetObjectPointer(clsGuid.GetGuid(), null, null));
                var values = (System.Collections.Generic.Dictionary<string, string>)dtm.GetType().GetField("Values").GetValue(dtm);
                // The four values are joined in key order, so "degC -50 150 1" means Unit degC,
                // LowerRange -50, UpperRange 150 and Damping 1.
                Assert.Equal("degC -50 150 1", string.Join(" ", new[] { "Unit", "LowerRange", "UpperRange", "Damping" }.Select(k => values[k])));
            }
        }

        [Fact]
        public void DeviceThatNoDtmFitsEndsInTheErrorState()
        {
            using (Wizard w = Start())
            {
                clsStateSelectDevice found = Found(w, "HART Gateway 2");
                // Every match of TT-102 with a MatchValue of 100 or more is removed. Use then
                // waits for Error instead of DeviceParameter.
                On(() => found.DeviceTopologyNodeList[1].MatchList.RemoveAll(m => m.MatchValue >= 100));
                clsStateError error = Use<clsStateError>(w, found, 1, enumState.Error);
                Assert.Equal("Scan did not find a matching dtm", error.ErrorList.Single().DisplayText);
                // After the failure, the model has no device selected.
                Assert.Null(w.Machine.Model.SelectedDeviceNode);
            }
        }

        /// <summary>
        /// The help button ("?") asks the frame for its help, on the GUI thread: the file is missing here, which the
        /// frame says. The view model holds WPF types and does not load here, so its call is made as it makes it.
        /// </summary>
        [Fact]
        public void HelpReachesTheFrameWhichSaysTheFileIsMissing()
        {
            string message = null;
            // Takes the message text from the frame's message box event. The finally block
            // unsubscribes even when an assert fails.
            EventHandler<QuaneVelEventShowMessageBoxValidArgs> said = (s, e) => message = e.Message;
            m_F.Main.ShowMessageBoxValidEvent += said;
            try
            {
                using (Wizard w = Start())
                {
                    IQuaneVelUIKernel kernel = w.Machine.Addin.UIKernel;
                    // Asks the kernel for a ShowHelp modal window, with the kernel itself as the
                    // descriptor, and ends the call on the GUI thread.
                    On(() => kernel.EndShowModalWindow(kernel.BeginShowModalWindow(clsGuid.GetGuid(false), (IQuaneVelDescriptor)kernel, QuaneVelEnumUserinterfaceType.ShowHelp, "", null, null, null)));
                    // The message can come after the call returns, so this polls up to 100 times,
                    // 100 ms apart. If it never comes, message stays null and the match fails.
                    for (int i = 0; i < 100 && message == null; i++) Thread.Sleep(100);
                    // The whole message must read "Helpfile <...> not found.", with any path
                    // between the angle brackets.
                    Assert.Matches("^Helpfile <.*> not found\\.$", message);
                }
            }
            finally { m_F.Main.ShowMessageBoxValidEvent -= said; }
        }

        /// <summary>
        /// The progress window that the wizard hands to the kernel, with a subscriber of its caption, show and unload
        /// events that throws: each call still ends, with the subscriber's exception.
        /// </summary>
        [Fact]
        public void ProgressWindowCallsEndWhenASubscriberThrows()
        {
            using (Wizard w = Start())
            {
                // Built as Progress builds it, but with an empty invoke id and no source or loaded
                // callback.
                var window = new clsQuaneVelProgressWindow(w, w.Machine, w.Machine.Addin.UIKernel.GUIThreadInvoker, "", null, "Progress", null);
                // The same throwing handler is attached to all three events.
                EventHandler<QuaneVelEventActionBaseArgs> fails = (s, e) => throw new InvalidOperationException("subscriber");
                window.SetCaptionEvent += fails;
                window.ShowEvent += fails;
                window.UnloadEvent += fails;
                // Starts the three calls one after another and checks each of their results in
                // turn.
                foreach (IAsyncResult ar in new[] { window.BeginSetCaption("", "Caption", null, null), window.BeginShow("", null, null), window.BeginUnload("", null, null) })
                {
                    // Each call has to signal within 10 seconds. EndActionBool must then rethrow
                    // the subscriber's exception, recognised by its message.
                    Assert.True(ar.AsyncWaitHandle.WaitOne(10000), "The call does not end.");
                    Assert.Equal("subscriber", Assert.Throws<InvalidOperationException>(() => AsyncResultFactory.EndActionBool(ar)).Message);
                }
            }
        }

        [Fact]
        public void FavouritesAreSavedExportedImportedDeletedAndOpened()
        {
            using (Wizard w = Start())
            {
                clsState device = Search(w);
                // Each btSaveAsFavorite opens the description form, which ShowDialog(Form) fills
                // with the current Caption. This saves "Fav A" and then "Fav B".
                foreach (string caption in new[] { "Fav A", "Fav B" })
                {
                    w.Caption = caption;
                    Act(device, "btSaveAsFavorite");
                }
                // Goes straight to the favourites state instead of through a button.
                On(() => w.Machine.SetState(enumState.Favorites));
                Run(Wait<clsStateFavorites>(w, enumState.Favorites).CommandEdit);
                clsStateEditFavorites edit = Wait<clsStateEditFavorites>(w, enumState.EditFavorites);
                On(() => Select(edit.TemplateList, "Fav A"));
                // The export writes to this path in the temporary folder, and the import below
                // reads it back.
                w.File = Path.Combine(Path.GetTempPath(), "wizard.pwdcpck");
                Act(edit, "btExport");
                Run(Wait<clsStateFavorites>(w, enumState.Favorites).CommandImport);
                clsStateImportFavorites import = Wait<clsStateImportFavorites>(w, enumState.ImportFavorites);
                On(() => Select(import.TemplateList, "Fav A"));
                // Imports "Fav A" from the package while "Fav A" is still saved. The message box
                // that follows is answered with its first action.
                Act(import, "btImport");
                On(() => w.Answers[0]());
                Run(Wait<clsStateFavorites>(w, enumState.Favorites).CommandEdit);
                edit = Wait<clsStateEditFavorites>(w, enumState.EditFavorites);
                On(() => Select(edit.TemplateList, "Fav B"));
                // Deletes "Fav B" and confirms it through the message box's first action.
                Act(edit, "btDelete");
                On(() => w.Answers[0]());
                clsStateFavorites favorites = Wait<clsStateFavorites>(w, enumState.Favorites);
                // Left are the original "Fav A" and the imported copy, which got " (1)" added to
                // its caption. The captions are sorted, so the order of the list does not matter.
                Assert.Equal(new[] { "Fav A", "Fav A (1)" }, w.Machine.Model.MyScanList.Select(f => f.Caption).OrderBy(c => c));

                IQuaneVelAction a = m_F.Kernel.Action;
                // Starts a new project with noSave before the favourite is opened. The count of 3
                // below is taken in that project.
                a.EndNewProject(a.BeginNewProject(clsGuid.GetGuid(), "", QuaneVelEnumSaveMode.noSave, null, null));
                // Selecting a favourite in the favourites list opens it and leads to the device
                // parameter state.
                On(() => Select(favorites.TemplateList, "Fav A (1)"));
                Wait<clsState>(w, enumState.DeviceParameter);
                Assert.Equal("HART Device", w.Machine.Model.SelectedDeviceNode.CatalogueObject.Name);
                Assert.Equal(3, m_F.Kernel.Project.Collection.Count);
            }
        }

        [Fact]
        public void ImportListsAPackageWhereACaptionAndItsPlaceReadAsAnother()
        {
            using (Wizard w = Start())
            {
                clsState device = Search(w);
                foreach (string caption in new[] { "Tank1", "Tank" })
                {
                    w.Caption = caption;
                    Act(device, "btSaveAsFavorite");
                }
                // "Tank1" first and "Tank" eleventh: caption and place both read "Tank10".
                w.File = Path.Combine(Path.GetTempPath(), "tanks.pwdcpck");
                // Builds the package by hand: 11 pairs of entries named tank0 to tank10, each a
                // favourite's .pwdc file and its .tp5 template file.
                using (Ionic.Zip.ZipFile zip = new Ionic.Zip.ZipFile())
                {
                    for (int i = 0; i < 11; i++)
                    {
                        // Entry 0 takes the "Tank1" favourite, and entries 1 to 10 each take the
                        // "Tank" one.
                        clsDataFileTemplate favorite = (clsDataFileTemplate)w.Machine.Model.MyScanList.Single(f => f.Caption == (i == 0 ? "Tank1" : "Tank"));
                        zip.AddEntry("tank" + i + ".pwdc", File.ReadAllBytes(favorite.Filename));
                        zip.AddEntry("tank" + i + ".tp5", File.ReadAllBytes(favorite.TemplateFile));
                    }
                    zip.Save(w.File);
                }
                On(() => w.Machine.SetState(enumState.Favorites));
                Run(Wait<clsStateFavorites>(w, enumState.Favorites).CommandImport);
                clsStateImportFavorites import = Wait<clsStateImportFavorites>(w, enumState.ImportFavorites);
                // All 11 favourites are listed: ten "Tank" first, and the "Tank1" from entry tank0
                // last.
                Assert.Equal(Enumerable.Repeat("Tank", 10).Append("Tank1"), import.TemplateList.Select(t => t.Favorite.Caption));
                // Cancels the import and then deletes the temporary package.
                Act(import, "btCancel");
                File.Delete(w.File);
            }
        }

        [Fact]
        public void SettingWithAnAmpersandIsReadBackAfterRestart()
        {
            // The first wizard writes the value and is disposed. A second wizard reads it, with ""
            // as the default, so the test fails if the value is not found.
            using (Wizard w = Start())
                On(() => w.Machine.Model.SetSettingElement("Note", "A & B"));
            using (Wizard w = Start())
                Assert.Equal("A & B", On(() => w.Machine.Model.GetSettingElement("Note", "")));
        }

        [Fact]
        public void CommunicationSortIsReadBackAfterRestart()
        {
            using (Wizard w = Start())
            {
                clsStateSelectCommunication select = NewSearch(w);
                // Sets the sort of the communication list to Protocol, as an int.
                On(() => select.SortType = (int)clsSortValue.enumSortType.Protocol);
            }
            using (Wizard w = Start())
                Assert.Equal((int)clsSortValue.enumSortType.Protocol, NewSearch(w).SortType);
        }

        [Fact]
        public void CatalogueRebuildRefusedByTheKernelShowsItsError()
        {
            IQuaneVelAction a = m_F.Kernel.Action;
            // Cancels every catalogue scan the kernel validates while it is subscribed.
            EventHandler<QuaneVelEventCancelBaseArgs> veto = (s, e) => e.Cancel = true;
            using (Wizard w = Start())
            {
                On(() => w.Machine.SetState(enumState.Settings));
                clsStateSettings settings = Wait<clsStateSettings>(w, enumState.Settings);
                // The veto is added only once the Settings state is reached.
                a.ScanDeviceCatalogueValidEvent += veto;
                try
                {
                    // "Update device catalogue", Yes.
                    On(() => { settings.CommandRefreshDeviceCatalogue.Execute(null); w.Answers[0](); });
                    // The error text must contain the name of the kernel's cancel exception.
                    Assert.Contains("QuaneVelExceptionValidCancel", Wait<clsStateError>(w, enumState.Error).ErrorList.Single().DisplayText);
                }
                finally
                {
                    // The catalogue is built again for the other tests.
                    a.ScanDeviceCatalogueValidEvent -= veto;
                    // The veto is removed first, or this rebuild would be cancelled too.
                    a.EndScanDeviceCatalogue(a.BeginScanDeviceCatalogue(clsGuid.GetGuid(), null, null));
                }
            }
        }
    }
}
