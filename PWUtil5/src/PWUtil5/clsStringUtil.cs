using System;

namespace PWUtil5
{
   /// <summary>
   /// String-Hilfsfunktionen.
   /// </summary>
   public static class clsStringUtil
   {
      /// <summary>
      /// Liefert den Teil vor dem ersten Trennzeichen; text behält den Rest ("" wenn kein Trennzeichen).
      /// </summary>
      public static string NextString(ref string text, string sep)
      {
         string part = "";
         return NextString(ref text, sep, ref part, false);
      }

      public static string NextString(ref string text, string sep, bool trim)
      {
         string part = "";
         return NextString(ref text, sep, ref part, trim);
      }

      public static string NextString(ref string text, string sep, ref string part)
      {
         return NextString(ref text, sep, ref part, false);
      }

      /// <summary>
      /// Wie oben; part erhält zusätzlich den abgetrennten Teil, trim entfernt Leerzeichen.
      /// </summary>
      public static string NextString(ref string text, string sep, ref string part, bool trim)
      {
         if (text == null) text = "";
         int pos = text.IndexOf(sep, StringComparison.Ordinal);
         if (pos < 0)
         {
            part = text;
            text = "";
         }
         else
         {
            part = text.Substring(0, pos);
            text = text.Substring(pos + sep.Length);
         }
         if (trim)
         {
            part = part.Trim();
            text = text.Trim();
         }
         return part;
      }

      /// <summary>Setzt die durch '|' getrennten Werte von fstr der Reihe nach für die Platzhalter %s ein.</summary>
      public static string FillString(string text, string fstr)
      {
         foreach (string value in (fstr ?? "").Split('|'))
         {
            int pos = text.IndexOf("%s");
            if (pos < 0) break;
            text = text.Substring(0, pos) + value + text.Substring(pos + 2);
         }
         return text;
      }

      /// <summary>Wandelt Steuerzeichenfolgen (\n, \t) in die Zeichen um.</summary>
      public static string FormatString(string text)
      {
         return text.Replace("\\n", "\n").Replace("\\t", "\t");
      }

      public static string RemoveBraces(string text)
      {
         return text.Trim('{', '}');
      }

      public static string AnsiToHtml(string text)
      {
         return System.Net.WebUtility.HtmlEncode(text);
      }
   }

   public static class clsGuid
   {
      /// <summary>Neue GUID in geschweiften Klammern, groß oder klein geschrieben.</summary>
      public static string GetGuid(bool upper = true)
      {
         string guid = "{" + Guid.NewGuid().ToString() + "}";
         return upper ? guid.ToUpper() : guid;
      }

      public static string RemoveBraces(string guid)
      {
         return clsStringUtil.RemoveBraces(guid);
      }
   }

   public class clsXml : System.Xml.XmlDocument
   {
      private System.Xml.XmlNamespaceManager m_NsMgr;

      public clsXml() { m_NsMgr = new System.Xml.XmlNamespaceManager(NameTable); }

      /// <summary>prefix steht in Pfaden für den Namespace uri.</summary>
      public clsXml(string prefix, string uri) : this() { m_NsMgr.AddNamespace(prefix, uri); }

      /// <summary>XML als Text; beim Setzen gelten die Präfixe des Dokuments, der Default-Namespace als "x".</summary>
      public string XmlStream
      {
         get { return OuterXml; }
         set
         {
            LoadXml(value);
            foreach (System.Xml.XmlElement e in SelectNodes("//*"))
               foreach (System.Xml.XmlAttribute a in e.Attributes)
                  if (a.Prefix == "xmlns" && !m_NsMgr.HasNamespace(a.LocalName)) m_NsMgr.AddNamespace(a.LocalName, a.Value);
                  else if (a.Name == "xmlns" && !m_NsMgr.HasNamespace("x")) m_NsMgr.AddNamespace("x", a.Value);
         }
      }

      /// <summary>Wert des Attributs name am Element, defvalue wenn es fehlt.</summary>
      public string GetInformationByElement(System.Xml.XmlElement element, string name, string defvalue)
      {
         return GetAttributeValue(element, name, defvalue);
      }

      public static string GetAttributeValue(System.Xml.XmlNode node, string name, string defvalue)
      {
         System.Xml.XmlAttribute attr = node == null || node.Attributes == null ? null : node.Attributes[name];
         return attr == null ? defvalue : attr.Value;
      }

      /// <summary>Zahlwert des Attributs name, defvalue wenn es fehlt.</summary>
      public static int GetAttributeValue(System.Xml.XmlNode node, string name, int defvalue)
      {
         string v = GetAttributeValue(node, name, (string)null);
         return v == null ? defvalue : int.Parse(v, System.Globalization.CultureInfo.InvariantCulture);
      }

      /// <summary>Präfixe für XPath-Abfragen (die des Dokuments, der Default-Namespace als "x").</summary>
      public System.Xml.XmlNamespaceManager NamespaceManager { get { return m_NsMgr; } }

      /// <summary>Wie XmlDocument.SelectSingleNode, mit den Präfixen des Dokuments ("x" für den Default-Namespace).</summary>
      public new System.Xml.XmlNode SelectSingleNode(string xpath) { return SelectSingleNode(xpath, m_NsMgr); }

      /// <summary>Erstes Element zum Pfad, relativ zu element oder zum Dokument; sonst null.</summary>
      public System.Xml.XmlElement GetFirstElement(string path, System.Xml.XmlElement element = null)
      {
         return ((System.Xml.XmlNode)element ?? this).SelectSingleNode(path, m_NsMgr) as System.Xml.XmlElement;
      }

      /// <summary>Text des Elements zum Pfad, sonst das Attribut des letzten Pfadteils (z.B. "A/B/Version"), defvalue wenn beides fehlt.</summary>
      public string GetInformation(string path, System.Xml.XmlElement element = null, string defvalue = "")
      {
         System.Xml.XmlElement e = GetFirstElement(path, element);
         if (e != null) return e.InnerText;
         System.Xml.XmlNode a = ((System.Xml.XmlNode)element ?? this).SelectSingleNode(path.Insert(path.LastIndexOf('/') + 1, "@"), m_NsMgr);
         return a == null ? defvalue : a.Value;
      }

      public System.Xml.XmlElement GetFirstChildElement(System.Xml.XmlElement element)
      {
         System.Xml.XmlNode n = element == null ? null : element.FirstChild;
         while (n != null && !(n is System.Xml.XmlElement)) n = n.NextSibling;
         return (System.Xml.XmlElement)n;
      }

      public System.Xml.XmlElement GetNextElement(System.Xml.XmlElement element)
      {
         System.Xml.XmlNode n = element.NextSibling;
         while (n != null && !(n is System.Xml.XmlElement)) n = n.NextSibling;
         return (System.Xml.XmlElement)n;
      }
   }

   /// <summary>Stoppuhr für Laufzeitmessungen.</summary>
   public class clsPerformanceTime
   {
      private System.Diagnostics.Stopwatch m_Watch = new System.Diagnostics.Stopwatch();

      public void SetStart() { m_Watch.Restart(); }

      public long TimeElapstMS { get { return m_Watch.ElapsedMilliseconds; } }
   }

   public enum enumMessageLevel
   {
      Error = 1,
      Details = 2
   }
}
