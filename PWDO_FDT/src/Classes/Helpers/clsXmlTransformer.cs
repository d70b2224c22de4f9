/*
 * Turns FDT print XML into a transformed document with XSLT. The constructor loads the
 * DTMSTYLE.XSL template from the XSL template path. When that file exists, it also fills a map of
 * placeholder keys to default print labels. TransformPrintDoc prefers a style embedded in the
 * print XML. Without one, it fills the template's $(...) placeholders with translated labels and
 * sets its xsl:param values from the print settings, then hands the stylesheet and source to
 * TransformXml. An empty string comes back when no stylesheet is available or the transform fails.
 */
using PWID.Exceptions;
using PWID.Interfaces;
using PWUtil5;
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml.Xsl;
using System.IO;
using System.Xml;
using System.Xml.XPath;

namespace PWDO_FDT.Classes.Helpers
{
    /// <summary>
    /// Transformer for xml into printing context
    /// </summary>
    internal class clsXmlTransformer
    {
        private string m_RegPath="";
        private Dictionary<string, string> m_Dict;
        private PWUtil5.clsLanguage m_Language;
        private const string CSETTINGS = @"Settings";
        /// <summary>
        /// Settings subkey for the print options, which gives "Settings\Print".
        /// </summary>
        private const string CPRINTSETTINGS = CSETTINGS+@"\Print";
        /// <summary>
        /// Template text read in the constructor; it stays empty when DTMSTYLE.XSL does not exist,
        /// and TransformPrintDoc then returns "" unless the print XML carries its own style.
        /// </summary>
        private string m_XslStyleStream = "";
        public clsXmlTransformer(clsPWDO pwdo)
        {
            this.m_RegPath = pwdo.PWPOUiKernel.SystemInformation.LocalMachineRegistryPath;
            this.m_Language = pwdo.PWMainLanguage;
            string styleFile = System.IO.Path.Combine(pwdo.PWPOUiKernel.SystemInformation.XSLTemplatePath, "DTMSTYLE.XSL");
            // The map is filled only when the template file exists; each key names a $(Key)
            // placeholder and each value is the default label if the language gives none.
            m_Dict = new Dictionary<string, string>();
            if (File.Exists(styleFile))
            {
                m_XslStyleStream=File.ReadAllText(styleFile);

                m_Dict.Add("DeviceDescription", @"Geräte Beschreibung");
                m_Dict.Add("Manufacturer", "Hersteller");
                m_Dict.Add("Device", "Gerät");
                m_Dict.Add("Description", "Beschreibung");
                m_Dict.Add("ProjectPath", "Projekt Pfad");

                m_Dict.Add("Unit", "Einheit");
                m_Dict.Add("Range", "Bereich");
                m_Dict.Add("LowerValue", "Untere Grenze");
                m_Dict.Add("UpperValue", "Obere Grenze");


                m_Dict.Add("Version", "Version");
                m_Dict.Add("Classification", @"Klassifikation");
                m_Dict.Add("DeviceParameters", "Geräte-Parameter");
                m_Dict.Add("Name", "Name");

                m_Dict.Add("Value", "Wert");
                m_Dict.Add("State", "Status");
                m_Dict.Add("UnitList", "Einheit-Liste");
                m_Dict.Add("Tag", "Tag");
                m_Dict.Add("Address", "Adresse");
                m_Dict.Add("Channel", "Kanal");

                m_Dict.Add("DeviceTag", @"Geräte Tag");
                m_Dict.Add("DeviceType", @"Geräte Typ (DTM)");
                m_Dict.Add("Generated", "Erfasst");
                m_Dict.Add("LastChanged", "Letzte Änderung");
                m_Dict.Add("Comment", "Kommentar");

                m_Dict.Add("DevSpecData", @"Geräte-spezifische Daten");

            }

        }

        /// <summary>
        /// Transform printing xml
        /// </summary>
        /// <param name="projnod"></param>
        /// <param name="printXML"></param>
        /// <returns></returns>
        public string TransformPrintDoc(IQuaneVelProjectNode projnod, string printXML)
        {
            string ret = "";
			string errortext = "";
            clsXml pdoxml = new clsXml();
            string xsl = "";
            // Removes this one stylesheet processing instruction before the text is parsed; other
            // forms of the instruction are left in place.
            printXML=printXML.Replace("<?xml:stylesheet type=\"text/xsl\" href=\"DTMDocumentationStyle.xsl\"?>", "");
            pdoxml.XmlStream = printXML;
            // A non-empty embedded style takes precedence over the template and is used unchanged,
            // without labels or print settings.
            XmlNode node = pdoxml.SelectSingleNode("x:FDT/x:DTMStyleForCompleteDocument");
            if ((node == null)
                || node.InnerXml == "")
            {
				XmlNode prms = null;
				XmlNode param = null;

                xsl = m_XslStyleStream;
                if (xsl == "")
                    return "";
                // The caption is passed through clsStringUtil.AnsiToHtml before it replaces
                // $(DTMNAME).
                xsl = xsl.Replace("$(DTMNAME)", clsStringUtil.AnsiToHtml( projnod.Caption));
                foreach (KeyValuePair<string, string> pair in m_Dict)
                {
                    // Keys cannot collide: "$(Unit)" includes its closing parenthesis, so it does
                    // not match inside "$(UnitList)", and "$(Description)" does not match inside
                    // "$(DeviceDescription)".
                    xsl = xsl.Replace("$(" + pair.Key + ")", clsStringUtil.AnsiToHtml( m_Language.GetString("Print", pair.Key, pair.Value)));
                }
                //now patch into stlyestyling
                pdoxml = new clsXml();
                // The stylesheet is parsed only after the text replacements, so the template must
                // be well-formed XML with the labels already inserted.
                pdoxml.XmlStream = xsl;
                prms = pdoxml.SelectSingleNode("/xsl:stylesheet");
                // The template must declare every parameter named below; a missing one leaves
                // param null and the InnerText assignment throws.
                param = prms.SelectSingleNode("./xsl:param[@name = \"parParsView\"]", pdoxml.NamespaceManager);
                // Each parameter takes the value from clsRegistry.GetSettingExt under
                // Settings\Print, with the last argument as the default; only parParsView defaults
                // to "table", all others to "1".
                param.InnerText = PWUtil5.clsRegistry.GetSettingExt(m_RegPath, CPRINTSETTINGS, "PrintParsView", "table");
                param = prms.SelectSingleNode("./xsl:param[@name = \"parGridLines\"]", pdoxml.NamespaceManager);
                param.InnerText = PWUtil5.clsRegistry.GetSettingExt(m_RegPath, CPRINTSETTINGS, "PrintGridLines", "1");
                param = prms.SelectSingleNode("./xsl:param[@name = \"parDeviceDescr\"]", pdoxml.NamespaceManager);
                param.InnerText = PWUtil5.clsRegistry.GetSettingExt(m_RegPath, CPRINTSETTINGS, "PrintDeviceDescr", "1");
                param = prms.SelectSingleNode("./xsl:param[@name = \"parGraphics\"]", pdoxml.NamespaceManager);
                param.InnerText = PWUtil5.clsRegistry.GetSettingExt(m_RegPath, CPRINTSETTINGS, "PrintGraphics", "1");

                param = prms.SelectSingleNode("./xsl:param[@name = \"parParGroupTitle\"]", pdoxml.NamespaceManager);
                param.InnerText = PWUtil5.clsRegistry.GetSettingExt(m_RegPath, CPRINTSETTINGS, "PrintParGroupTitle", "1");
                param = prms.SelectSingleNode("./xsl:param[@name = \"parAttrNames\"]", pdoxml.NamespaceManager);
                param.InnerText = PWUtil5.clsRegistry.GetSettingExt(m_RegPath, CPRINTSETTINGS, "PrintAttrNames", "1");
                param = prms.SelectSingleNode("./xsl:param[@name = \"parUnit\"]", pdoxml.NamespaceManager);
                param.InnerText = PWUtil5.clsRegistry.GetSettingExt(m_RegPath, CPRINTSETTINGS, "PrintUnit", "1");
                param = prms.SelectSingleNode("./xsl:param[@name = \"parStatus\"]", pdoxml.NamespaceManager);
                param.InnerText = PWUtil5.clsRegistry.GetSettingExt(m_RegPath, CPRINTSETTINGS, "PrintStatus", "1");
                param = prms.SelectSingleNode("./xsl:param[@name = \"parRanges\"]", pdoxml.NamespaceManager);
                param.InnerText = PWUtil5.clsRegistry.GetSettingExt(m_RegPath, CPRINTSETTINGS, "PrintRanges", "1");
                param = prms.SelectSingleNode("./xsl:param[@name = \"parDescription\"]", pdoxml.NamespaceManager);
                param.InnerText = PWUtil5.clsRegistry.GetSettingExt(m_RegPath, CPRINTSETTINGS, "PrintDescription", "1");
                param = prms.SelectSingleNode("./xsl:param[@name = \"parUnitList\"]", pdoxml.NamespaceManager);
                param.InnerText = PWUtil5.clsRegistry.GetSettingExt(m_RegPath, CPRINTSETTINGS, "PrintUnitList", "1");

                // The patched stylesheet is serialized back to text, because TransformXml takes
                // the stylesheet as a string.
                xsl = pdoxml.DocumentElement.OuterXml;

            }
            else
                xsl = node.InnerXml;
            ret = this.TransformXml(
                xsl,
                printXML,
                out errortext);
            return ret;
        }
        private string TransformXml(string xslstream, string srcxml, out string errortext)
        {
            string outStrig = "";
            errortext = "";
            // An empty stylesheet skips the transform and returns "".
            if (xslstream != "")
            {
                try
                {
                    System.Xml.Xsl.XslCompiledTransform proc = new System.Xml.Xsl.XslCompiledTransform();
                    TextReader trdr = new StringReader(srcxml);
                    XmlReaderSettings srcSettings = new XmlReaderSettings();
                    // DTDs in the print XML are parsed, and with no XmlResolver no external
                    // resource is fetched.
                    srcSettings.DtdProcessing = DtdProcessing.Parse;
                    srcSettings.XmlResolver = null;
                    XPathDocument navig = new XPathDocument(XmlReader.Create(trdr, srcSettings));
                    StringBuilder mb = new StringBuilder();
                    TextWriter trwr = new StringWriter(mb);
                    System.Xml.XmlTextReader xslReader = new System.Xml.XmlTextReader(new StringReader(xslstream));
                    xslReader.XmlResolver = null;
                    proc.Load(xslReader);
                    // No argument list is passed, so the stylesheet parameters keep the values
                    // written into it above.
                    proc.Transform(navig, null, trwr);
                    outStrig = mb.ToString();
                    PWDebug.ShowData(0, " Transformed Response <" + outStrig + ">");
                }
                catch (Exception ex)
                {
                    // On failure the message goes to errortext and the debug trace, and the empty
                    // output string is returned.
                    errortext = ex.Message;
                    PWDebug.ShowData(0, " Transform exception <" + ex.Message + ">");
                }
            }
            return outStrig;

        }

    }
}
