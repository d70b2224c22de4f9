/*
 * Runs two frame starts one after another inside a single test. The first frame saves a project;
 * the second starts without a scan, must load the first one's catalogue unchanged and then open
 * the saved project.
 */
using System;
using System.IO;
using System.Linq;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;
using Xunit;

/// <summary>
/// This collection does not run in parallel with others, so its frames never run alongside another
/// fixture's frame.
/// </summary>
[CollectionDefinition("NextStart", DisableParallelization = true)]
public class NextStartCollection { }

/// <summary>A project saved in one frame, opened by the next frame start, which loads the first one's catalogue files.</summary>
[Collection("NextStart")]
public class NextStartTests
{
    [Fact]
    public void ProjectSavedInOneFrameOpensInTheNextStart()
    {
        string file = Path.Combine(Path.GetTempPath(), "pwdo_fdt_nextstart.PW5");
        File.Delete(file);
        var first = new DeviceObjectFixture();
        IQuaneVelProject p = first.Kernel.Project;
        Func<string, string, string> add = (parent, name) => p.EndAddProjectNodeFromCatalogue(p.BeginAddProjectNodeFromCatalogue(clsGuid.GetGuid(), parent, first.Catalogue(name).Id, false, false, null, null));
        IQuaneVelProjectNode gw = p.GetProjectNode(add("", "HART Gateway 2"));
        gw.EndSetTagname(gw.BeginSetTagname(clsGuid.GetGuid(), "GW_NEXT", null, null));
        string devcat = first.Catalogue("HART Device 2").Id;
        add(gw.Children.Single().Id, "HART Device 2");
        // The catalogue ids are recorded to compare against the next start's catalogue, in the
        // same order.
        string[] ids = first.Kernel.Catalogue.Collection.Select(c => c.Id).ToArray();
        Assert.True(first.Kernel.Action.EndSaveProject(first.Kernel.Action.BeginSaveProject(clsGuid.GetGuid(), file, false, null, null)));
        first.Dispose();

        // The path is plain concatenation, so CommonAppSettingsPath must end in a separator.
        string cat = ((IQuaneVelUIKernel)first.Main).SystemInformation.CommonAppSettingsPath + "QUANEVEL.CAT";
        DateTime written = File.GetLastWriteTimeUtc(cat);
        // Passing false skips the scan, so the catalogue can only come from the files written by
        // the first start.
        var next = new DeviceObjectFixture(false);
        Assert.Equal(ids, next.Kernel.Catalogue.Collection.Select(c => c.Id));
        // An unchanged write time shows that the next start read the catalogue file without
        // rewriting it.
        Assert.Equal(written, File.GetLastWriteTimeUtc(cat));
        IQuaneVelAction a = next.Kernel.Action;
        Assert.True(a.EndOpenProject(a.BeginOpenProject(clsGuid.GetGuid(), file, QuaneVelEnumSaveMode.noSave, null, null)));
        // The path runs from the gateway through its channel to the device.
        IQuaneVelProjectNode dev = next.Kernel.Project.GetProjectNodeByTag("GW_NEXT").Single().Children.Single().Children.Single();
        Assert.Equal(devcat, dev.CatalogueObject.Id);
        next.Dispose();
    }
}
