/*
 * Runs the add-in's scan identification chain outside a running frame. A HART gateway DTM from the
 * test DTMs answers a channel scan. The frame's shipped XSLT files turn that answer, and a
 * device's DtmInfo, into ident XML. The catalogue match then scores the device against the scanned
 * ids. A mocked system information object, set up after the frame's registry file is applied,
 * points the XSLT lookup at the frame's build folder. The second test checks how a semantic id
 * with only an exclusion pattern compares and displays.
 */
using System;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Xml;
using Jigfdt.Fdt100;
using Moq;
using OEMFDTContainer.Runtime.Hosting;
using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Classes.Actions;
using PWID.Classes;
using PWID.Interfaces;
using PWUtil5;
using StandInDtms;
using Xunit;

namespace PWTopologyScan.Tests
{
    /// <summary>PWBaseAddin's ident transformation and catalogue matching on the stand-in gateway's scan answer, with the frame's shipped XSLT.</summary>
    [Collection("Frame")]
    public class IdentTransformationTests
    {
        [Fact]
        public void GatewayScanAnswerMatchesTheFdt12DeviceInTheCatalogue()
        {
            string frame = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../QuaneVelFrame/bin/Debug/"));
            typeof(QuaneVelFrame.frmMain).Assembly.GetType("QuaneVelFrame.clsRegistryData").GetMethod("Apply", BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public)
                .Invoke(null, new object[] { Path.Combine(frame, "QuaneVelFrame.reg"), frame });
            var qv = new Mock<IQuaneVelSystemInformation>();
            qv.SetupGet(q => q.Path).Returns(frame);
            // XSLT and schema files are looked up below the frame's Debug folder.
            qv.SetupGet(q => q.XMLSchemaPath).Returns(frame + "XML/");
            qv.SetupGet(q => q.LocalMachineRegistryPath).Returns(@"SOFTWARE\QuaneVel\QuaneVel 4.0\");

            // the FDT 1.2.1 scan of the gateway's channel
            string answer = null;
            var done = new ManualResetEvent(false);
            var events = new Mock<IDtmScanEvents>();
            // Only a response for invocation id "1" is captured; the callback releases the wait
            // below.
            events.Setup(e => e.OnScanResponse("1", It.IsAny<string>())).Callback<string, string>((i, r) => { answer = r; done.Set(); });
            var site = new Mock<IDtmSite>();
            // The gateway reaches the scan events through its site's Container.
            site.SetupGet(s => s.Container).Returns(events.Object);
            var gateway = new HartGatewayFdt12();
            gateway.Init(site.Object, 0);
            // Starts the scan on the gateway's first channel with invocation id "1"; the answer
            // arrives later through the callback.
            Assert.True(((IFdtChannelScan)((FdtChannels)gateway.GetChannels())[0]).ScanRequest("1", ""));
            // Waits up to ten seconds for the asynchronous answer.
            Assert.True(done.WaitOne(10000));

            // The protocol id is the string form of HartProtocol in upper case; it selects the
            // XSLT files below.
            string protid = HartDtmBase.HartProtocol.ToString().ToUpper(), error = "";
            var protocol = new QuaneVelProtocol(protid, "HART");
            var scan = new clsXml("x", "x-schema:DTMScanIdentSchema.xml");
            // The FDT 1.2.1 transformation turns the raw scan answer into the scan ident format;
            // any transformation error is written to error.
            scan.XmlStream = clsActionScanBase.TransformXml(clsActionScanBase.GetFDT121XslTransformationFile(protid, qv.Object), answer, ref error);
            var found = new clsSemanticIdList(protocol);
            // Only the first ScanIdentification is read into semantic ids.
            found.FillByScanIdentification((XmlElement)scan.GetFirstElement("x:FDT/x:ScanIdentifications").FirstChild, false);
            Assert.Equal("PT-101", found.GetItem(enumSemanticId.IdDeviceTag).Value);
            Assert.Equal("0", found.GetItem(enumSemanticId.IdAddress).Value);

            // the FDT 1.2 device's catalogue entry (its DtmInfo, as the scan wraps it) through the FDT 1.2 transformation
            DtmDeviceType t = new HartDeviceFdt12().DeviceTypes[0];
            // Wraps the device type's name and vendor in a DtmInfo document, as the catalogue
            // would hold it.
            string info = "<FDT xmlns=\"x-schema:DTMInformationSchema.xml\"><DtmInfo><DtmDeviceTypes><DTMDeviceTypes><DtmDeviceType name=\"" + t.Name
                + "\"><DeviceTypeInformation vendor=\"" + t.Vendor + "\"/></DtmDeviceType></DTMDeviceTypes></DtmDeviceTypes></DtmInfo></FDT>";
            var ident = new clsXml("DevId", "x-schema:DTMDeviceTypeIdentSchema.xml");
            ident.XmlStream = clsActionScanBase.TransformXml(clsActionScanBase.GetFDT12XslTransformationFile(protid, qv.Object), info, ref error);
            var cat = new Mock<IQuaneVelCatalogueNode>();
            cat.SetupGet(c => c.Name).Returns(t.Name);
            // The catalogue node needs only a Name here; the match takes the first
            // DeviceIdentification of the transformed XML.
            var match = new clsCatalogueMatch(cat.Object, protocol, ident.GetFirstElement("DevId:FDT/DevId:DeviceIdentifications/DevId:DeviceIdentification"), null);
            // 100 is the score the device must reach against the gateway's scanned answer.
            Assert.Equal(100, match.CalculateMatchValue(found));
        }

        [Fact]
        public void AnExclusionPatternAloneIsShownAsTheNotItRequires()
        {
            var expected = new clsSemanticId(enumSemanticId.IDENTIFICATION, "DeviceTypeId", "");
            // Sets only the second pattern, which the display shows inside NOT(...).
            expected.SetValueRegExpr(null, "Temperature");
            // "HART Device" does not match the pattern "Temperature", so with nothing else
            // required the comparison is a match.
            Assert.Equal(enumSemanticMatch.Match, new clsSemanticId(enumSemanticId.IDENTIFICATION, "DeviceTypeId", "HART Device").Compare(expected));
            Assert.Equal("NOT(Temperature)", expected.DisplayValue);
        }
    }
}
